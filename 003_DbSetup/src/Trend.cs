/*
 * Holds one line of a trend view under the TrendTable region. It records the view and position it
 * belongs to, the loop and parameter it names, a format, an optional display range, integer start
 * and end times, a color, and a recipe. Every property reads and writes its own private field with
 * no checks. RecordID and TrendID are separate values, so several records can carry the same
 * TrendID.
 */
namespace DbSetup
{
    #region "TrendTable"
    public class Trend
    {
        private decimal recordID;
        
        private decimal trendID;
        
        /// <summary>
        /// An int position with no range check; any value, including a negative one, is stored.
        /// </summary>
        private int trendPOS;
        
        private string trendViewName;
        
        /// <summary>
        /// Not nullable, unlike Synoptic.LoopID, so every trend record carries a loop number, and
        /// an unset one reads 0.
        /// </summary>
        private decimal loopID;
        
        private string param;
        
        private string format;
        
        /// <summary>
        /// Nullable bounds; either can be null, and nothing orders them against each other.
        /// </summary>
        private float ? displayHigh;
        
        private float ? displayLow;
        
        /// <summary>
        /// Plain ints rather than DateTime, unlike DataLog's Datetime. No unit is fixed here, and
        /// EndTime is not checked against StartTime.
        /// </summary>
        private int startTime;
        
        private int endTime;
        
        /// <summary>
        /// Stored as text, as in Synoptic; no parsing happens here.
        /// </summary>
        private string color;
        
        /// <summary>
        /// Non-nullable; an unset recipe reads 0.
        /// </summary>
        private decimal recipeID;

        public decimal RecordID
        {
            get
            {
                return recordID;
            }
            set
            {
                recordID = value;
            }
        }

        public decimal TrendID
        {
            get
            {
                return trendID;
            }
            set
            {
                trendID = value;
            }
        }

        public int TrendPOS
        {
            get
            {
                return trendPOS;
            }
            set
            {
                trendPOS = value;
            }
        }

        public string TrendViewName
        {
            get
            {
                return trendViewName;
            }
            set
            {
                trendViewName = value;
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

        public string Param
        {
            get
            {
                return param;
            }
            set
            {
                param = value;
            }
        }

        public string Format
        {
            get
            {
                return format;
            }
            set
            {
                format = value;
            }
        }

        public float? DisplayHigh
        {
            get
            {
                return displayHigh;
            }
            set
            {
                displayHigh = value;
            }
        }

        public float ? DisplayLow
        {
            get
            {
                return displayLow;
            }
            set
            {
                displayLow = value;
            }
        }

        public int StartTime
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

        public int EndTime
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

        public string Color
        {
            get
            {
                return color;
            }
            set
            {
                color = value;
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
