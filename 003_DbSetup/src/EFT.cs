/*
 * Plain record of an ID, a start and an end DateTime, and an Assumed flag, each property reading
 * and writing its own field.
 */
using System;

namespace DbSetup
{
    public class EFT
    {
        private decimal eftID;

        private DateTime startTime;

        /// <summary>
        /// No check ties EndTime to StartTime, so an end earlier than the start is stored as given.
        /// Both default to DateTime.MinValue.
        /// </summary>
        private DateTime endTime;

        private bool assumed;

        public decimal EFTID
        {
            get
            {
                return eftID;
            }
            set
            {
                eftID = value;
            }
        }

        public DateTime StartTime
        {
            get
            {
                return startTime;
            }
            set
            {
                startTime = value;
            }
        }

        public DateTime EndTime
        {
            get
            {
                return endTime;
            }
            set
            {
                endTime = value;
            }
        }

        public bool Assumed
        {
            get
            {
                return assumed;
            }
            set
            {
                assumed = value;
            }
        }
    }
}
