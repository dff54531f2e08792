/*
 * Holds one alarm definition as a plain mutable record, grouped under the AlarmTable region. Each
 * property reads and writes its own private field with no checks, so any value is stored exactly
 * as given, including null for the strings and the four limits. The limits are nullable, so a row
 * can carry no value for a threshold. The decimal IDs and the bools fall back to 0 and false when
 * never set.
 */
using System;

namespace DbSetup
{
    #region "AlarmTable"
    public class Alarm
    {
        private decimal alarmID;
        private decimal loopID;
        private string type;
        /// <summary>
        /// Nullable, so a missing limit stays null instead of reading as 0. Nothing here checks
        /// that the four limits are in order, so LoLoLim may exceed LoLim if a caller sets them
        /// that way.
        /// </summary>
        private float ? loLoLim;
        private float ? loLim;
        private float ? hiHiLim;
        private float ? hiLim;
        /// <summary>
        /// Kept as one string; any splitting or reading of its contents happens outside this class.
        /// </summary>
        private string loShutDownList;
        private string hiShutDownList;
        private string priority;
        private bool enable;
        private bool audible;
        private string userName;
        /// <summary>
        /// Ties the alarm to a recipe by number only, with no object reference kept. The link
        /// therefore holds only as long as the IDs match.
        /// </summary>
        private decimal recipeID;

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

        /// <summary>
        /// Same decimal type as Loops.LoopID, so the two can be compared directly to match this
        /// alarm to a Loops row.
        /// </summary>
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

        public string Type
        {
            get
            {
                return type;
            }
            set
            {
                type = value;
            }
        }

        public float? LoLoLim
        {
            get
            {
                return loLoLim;
            }
            set
            {
                loLoLim = value;
            }
        }

        public float? LoLim
        {
            get
            {
                return loLim;
            }
            set
            {
                loLim = value;
            }
        }

        public float? HiHiLim
        {
            get
            {
                return hiHiLim;
            }
            set
            {
                hiHiLim = value;
            }
        }

        public float? HiLim
        {
            get
            {
                return hiLim;
            }
            set
            {
                hiLim = value;
            }
        }

        public string LoShutDownList
        {
            get
            {
                return loShutDownList;
            }
            set
            {
                loShutDownList = value;
            }
        }

        public string HiShutDownList
        {
            get
            {
                return hiShutDownList;
            }
            set
            {
                hiShutDownList = value;
            }
        }

        public string Priority
        {
            get
            {
                return priority;
            }
            set
            {
                priority = value;
            }
        }

        /// <summary>
        /// Defaults to false, so a new Alarm reads as not enabled until Enable is set true.
        /// </summary>
        public bool Enable
        {
            get
            {
                return enable;
            }
            set
            {
                enable = value;
            }
        }

        public bool Audible
        {
            get
            {
                return audible;
            }
            set
            {
                audible = value;
            }
        }

        public string UserName
        {
            get
            {
                return userName;
            }
            set
            {
                userName = value;
            }
        }

        public decimal RecipeID
        {
            get
            {
                return recipeID;
            }
            set
            {
                recipeID = value;
            }
        }

    }
    #endregion
}
