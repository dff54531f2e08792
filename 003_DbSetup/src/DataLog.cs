/*
 * Holds one time-stamped sample for a loop under the DataLogTable region, with the loop linked by
 * its decimal LoopID. The three float readings are nullable, so a sample can record some values
 * and leave others null. Mode and Units are free strings. Every property simply reads or writes
 * its own field.
 */
using System;

namespace DbSetup
{
    #region "DataLogTable"
    public class DataLog
    {
        private decimal dataLogID;
        
        private decimal loopID;
        
        private DateTime dateTime;
        
        /// <summary>
        /// Nullable, unlike the floats in CurrentStatusRow, so a missing reading survives as null
        /// instead of becoming 0.
        /// </summary>
        private float ? sP;
        
        private float ? pV;
        
        private float ? output;
        
        /// <summary>
        /// Mode is kept as text; no set of allowed values is enforced here.
        /// </summary>
        private string mode;
        
        private string units;

        public decimal DataLogID
        {
            get
            {
                return dataLogID;
            }
            set
            {
                dataLogID = value;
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

        /// <summary>
        /// A non-nullable DateTime, so a row never given a time reads DateTime.MinValue.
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

        public float? SP
        {
            get
            {
                return sP;
            }
            set
            {
                sP = value;
            }
        }

        public float? PV
        {
            get
            {
                return pV;
            }
            set
            {
                pV = value;
            }
        }

        public float? Output
        {
            get
            {
                return output;
            }
            set
            {
                output = value;
            }
        }

        public string Mode
        {
            get
            {
                return mode;
            }
            set
            {
                mode = value;
            }
        }

        public string Units
        {
            get
            {
                return units;
            }
            set
            {
                units = value;
            }
        }

    }
    #endregion
}
