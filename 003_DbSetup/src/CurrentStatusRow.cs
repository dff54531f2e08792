using System;

namespace DbSetup
{
    /// <summary>
    /// To contain the results of a query on the CurrentStatus Table. This class will contain 
    /// the current status of a particular loop. The parameters of a loop are the loop id, the loop name, 
    /// the set point, the process value, the output, the mode of the loop,the unit of the loop and the time 
    /// when the current status was inserted.
    /// </summary>
    public class CurrentStatusRow
    {
         /// <summary>
         /// These fields have no access modifier, so they are private to this class.
         /// </summary>
         decimal loopid;

         string loopName;

         /// <summary>
         /// SP, PV and Output are plain floats here, unlike the nullable readings in DataLog. A
         /// missing value therefore cannot be null and reads as 0 until it is set.
         /// </summary>
         float sp;

         float pv;

         float output;

         string mode;

         string units;

         string quality;

         /// <summary>
         /// When never assigned, this holds DateTime.MinValue.
         /// </summary>
         DateTime timeStamp;

        public decimal LoopID
        {

            get
            {
                return loopid;
            }

            set
            {
                loopid = value;
            }

        }
        public string LoopName
        {

            get
            {
                return loopName;
            }

            set
            {
                loopName = value;
            }

        }
        public float SP
        {


            get
            {
                return sp;
            }

            set
            {
                sp = value;
            }

        }
        public float PV
        {

            get
            {
                return pv;
            }

            set
            {

                pv = value;
            }

        }
        public float Output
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
        /// <summary>
        /// Quality is not named in the summary above, but it is carried as a free-text string.
        /// </summary>
        public string Quality
        {

            get
            {

                return quality;
            }

            set
            {
                quality = value;
            }






        }

        public DateTime TimeStamp
        {
            get
            {
                return timeStamp;
            }

            set
            {
                timeStamp = value;
            }
        }
    }
}
