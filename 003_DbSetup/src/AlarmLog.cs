/*
 * Holds one logged alarm entry under the AlarmLogTable region. It links back to an Alarm and a
 * loop through the decimal AlarmID and LoopID values rather than object references. Most
 * properties wrap explicit fields, while Type and Activity are auto-properties; either way, values
 * pass through unchecked.
 */
using System;

namespace DbSetup
{
    #region "AlarmLogTable"
    public class AlarmLog 
    {
        private decimal alarmLogID;
        private decimal alarmID;
        private decimal loopID;
        private DateTime dateTime;
        /// <summary>
        /// Backs Value. It is not nullable, unlike Alarm's limits, so an entry never given a
        /// reading reads 0 rather than null.
        /// </summary>
        private float value1;
        private string acknowledgeBy;

        public decimal AlarmLogID
        {
            get
            {
                return alarmLogID;
            }
            set
            {
                alarmLogID = value;
            }
        }

        public decimal AlarmID
        {
            get
            {
                return alarmID;
            }
            set
            {
                alarmID = value;
            }
        }

        public decimal LoopID
        {
            get
            {
                return loopID;
            }
            set
            {
                loopID = value;
            }
        }

        public string Type { get; set; }

        public string Activity { get; set; }

        /// <summary>
        /// Wraps a DateTime struct, so an entry never assigned a time reads DateTime.MinValue.
        /// </summary>
        public DateTime Datetime
        {
            get
            {
                return dateTime;
            }
            set
            {
                dateTime = value;
            }
        }

        public float Value
        {
            get
            {
                return value1;
            }
            set
            {
                value1 = value;
            }
        }

        public string AcknowledgeBy
        {
            get
            {
                return acknowledgeBy;
            }
            set
            {
                acknowledgeBy = value;
            }
        }

    }

    #endregion
}
