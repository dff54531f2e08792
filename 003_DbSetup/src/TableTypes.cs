/*
 * Defines four row records, each in its own region: Recipe, EventLog, UserDefinedEventLog and
 * Synoptic. Each property reads and writes a private field, except Recipe's DateTime and FolderID
 * auto-properties, and none validates what it is given. Recipe is matched elsewhere by its decimal
 * RecipeID, which Synoptic also carries. UserDefinedEventLog has the same ID, time, user and
 * comments properties as EventLog, but no Description or Value.
 */
using System;

namespace DbSetup
{
    #region "RecipeTable"
    /// <summary>
    /// Its RecipeID is the same decimal type that Alarm, Loops, Program, Trend, Synoptic and
    /// BatchView carry to match rows to a recipe.
    /// </summary>
    public class Recipe
    {
        private decimal recipeID;

        private string recipeName;
       
        private string description;

        /// <summary>
        /// Defaults to false. Nothing in this class sets it, so it changes only when a caller
        /// assigns UsedInBatch.
        /// </summary>
        private bool usedInBatch;

        private string owner;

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
        public string RecipeName
        {
            get
            {
                return recipeName;
            }
            set
            {
                recipeName = value;
            }
        }

        public string Description
        {
            get
            {
                return description;
            }
            set
            {
                description = value;
            }
        }

        public bool UsedInBatch
        {
            get
            {
                return usedInBatch;
            }
            set
            {
                usedInBatch = value;
            }
        }

        public string Owner
        {
            get
            {
                return owner;
            }
            set
            {
                owner = value;
            }
        }

        /// <summary>
        /// Auto-property with no backing field; an unset value reads DateTime.MinValue.
        /// </summary>
        public DateTime DateTime { get; set; }
        /// <summary>
        /// Matches Folder.FolderID in type. It is not nullable, so a recipe with no folder set
        /// reads 0.
        /// </summary>
        public decimal FolderID { get; set; }
    }

    #endregion

    #region "EventLogTable"
    /// <summary>
    /// Unlike UserDefinedEventLog, this also carries a Description and a nullable Value.
    /// </summary>
    public class EventLog 
    {
        private decimal eventID;
        
        /// <summary>
        /// Exposed as TimeStamp rather than under the field's name; it reads DateTime.MinValue when
        /// unset.
        /// </summary>
        private DateTime dateTime;
        
        private string description;
        
        /// <summary>
        /// Nullable, so an event without a numeric value keeps null instead of 0.
        /// </summary>
        private float ? value1;
        
        private string userName;
        
        private string commnets;

        public decimal EventID
        {
            get
            {
                return eventID;
            }
            set
            {
                eventID = value;
            }
        }

        public DateTime TimeStamp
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

        public string Description
        {
            get
            {
                return description;
            }
            set
            {
                description = value;
            }
        }

        public float? Value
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

        public string Comments
        {
            get
            {
                return commnets;
            }
            set
            {
                commnets = value;
            }
        }

    }
    #endregion

    #region "UserDefinedEventLogTable"
    /// <summary>
    /// Holds only ID, time, user and comments. These use the same names and types as EventLog's
    /// matching properties, so the shared values can be copied across one by one.
    /// </summary>
    public class UserDefinedEventLog
    {
        private decimal eventID;

        private DateTime dateTime;

        private string userName;

        private string commnets;

        public decimal EventID
        {
            get
            {
                return eventID;
            }
            set
            {
                eventID = value;
            }
        }

        public DateTime TimeStamp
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

        public string Comments
        {
            get
            {
                return commnets;
            }
            set
            {
                commnets = value;
            }
        }

    }
    #endregion

    #region "SynopticViewTable"
    /// <summary>
    /// Describes one element of a synoptic view: its kind in Element, an optional loop and
    /// parameter, a Format string, a rectangle given by X1, Y1, X2 and Y2, a display range, and a
    /// color.
    /// </summary>
    public class Synoptic
    {
        /// <summary>
        /// RecordID and SynopticID are kept apart, so nothing here stops several records from
        /// sharing one SynopticID.
        /// </summary>
        private decimal recordID;
        
        private decimal synopticID;
        
        private string synopticViewName;

        private string element;
        
        /// <summary>
        /// Nullable, unlike Trend.LoopID, so an element need not be bound to a loop.
        /// </summary>
        private decimal? loopID;
        
        private string param;
        
        private string format;

        /// <summary>
        /// Stored as plain ints; nothing here checks that X1 is at most X2 or that Y1 is at most
        /// Y2.
        /// </summary>
        private int x1;
        
        private int y1;
        
        private int x2;
        
        private int y2;
        
        /// <summary>
        /// Both display bounds are nullable and unchecked, so DisplayHigh may be null, or below
        /// DisplayLow, as a caller sets them.
        /// </summary>
        private float? displayHigh;
        
        private float? displayLow;
        
        /// <summary>
        /// Color is kept as text; no format is parsed or enforced here.
        /// </summary>
        private string color;
        
        private string userName;
        
        /// <summary>
        /// Non-nullable, so an unset RecipeID reads 0.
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

        public decimal SynopticID
        {
            get
            {
                return synopticID;
            }
            set
            {
                synopticID = value;
            }
        }

        public string SynopticViewName
        {
            get
            {
                return synopticViewName;
            }
            set
            {
                synopticViewName = value;
            }
        }

        public string Element
        {
            get
            {
                return element;
            }
            set
            {
                element = value;
            }
        }

        public decimal? LoopID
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

        public int X1
        {
            get
            {
                return x1;
            }
            set
            {
                x1 = value;
            }
        }

        public int Y1
        {
            get
            {
                return y1;
            }
            set
            {
                y1 = value;
            }
        }

        public int X2
        {
            get
            {
                return x2;
            }
            set
            {
                x2 = value;
            }
        }

        public int Y2
        {
            get
            {
                return y2;
            }
            set
            {
                y2 = value;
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

        public float? DisplayLow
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
