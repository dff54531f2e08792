/*
 * Holds one loop definition under the LoopsTable region: its ID, names, optional equipment and
 * initial setpoint, five OPC server tag strings, its recipe, and three flags. Most properties wrap
 * private fields with plain get and set, while LoopShutdownable and LoopShutdown are
 * auto-properties; none validates input. Alarm, DataLog, Trend, CurrentStatusRow, Synoptic and
 * Program carry a LoopID of the same decimal type, which is how they refer back to a Loops row.
 */
namespace DbSetup
{
    #region "LoopsTable"
    public class Loops 
    {
        private decimal loopID;
        private string userName;
        private string loopName;
        private string aliasName;
        /// <summary>
        /// Nullable, so a loop may have no initial setpoint and read null instead of 0.
        /// </summary>
        private float ? initialSetpoint;
        /// <summary>
        /// Nullable, unlike RecipeID, so a loop need not belong to any equipment.
        /// </summary>
        private decimal? equipmentID;
        /// <summary>
        /// Each OPC tag is a separate string returned by the matching OPCServerTag property. They
        /// are stored as given, so a null tag stays null.
        /// </summary>
        private string opcServerTagSP;
        private string opcServerTagPV;
        private string opcServerTagOut;
        private string opcServerTagMode;
        private string opcServerTagUnits;
        private decimal recipeID;
        private bool inactive;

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

        public string AliasName
        {
            get
            {
                return aliasName;
            }
            set
            {
                aliasName = value;
            }
        }

        public decimal? EquipmentID
        {
            get
            {
                return equipmentID;
            }
            set
            {
                equipmentID = value;
            }
        }

        public float? InitialSetpoint
        {
            get
            {
                return initialSetpoint;
            }
            set
            {
                initialSetpoint = value;
            }
        }

        public string OPCServerTagSP
        {
            get
            {
                return opcServerTagSP;
            }
            set
            {
                opcServerTagSP = value;
            }
        }

        public string OPCServerTagPV
        {
            get
            {
                return opcServerTagPV;
            }
            set
            {
                opcServerTagPV = value;
            }
        }

        public string OPCServerTagOUT
        {
            get
            {
                return opcServerTagOut;
            }
            set
            {
                opcServerTagOut = value;
            }
        }

        public string OPCServerTagMODE
        {
            get
            {
                return opcServerTagMode;
            }
            set
            {
                opcServerTagMode = value;
            }
        }

        public string OPCServerTagUNITS
        {
            get
            {
                return opcServerTagUnits;
            }
            set
            {
                opcServerTagUnits = value;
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

        /// <summary>
        /// Defaults to false, so a new Loops object reads as active until InActive is set.
        /// </summary>
        public bool InActive
        {
            get
            {
                return inactive;
            }
            set
            {
                inactive = value;
            }
        }


        /// <summary>
        /// Both are auto-properties that default to false. Nothing here links LoopShutdown to
        /// LoopShutdownable, so one can be true while the other is false.
        /// </summary>
        public bool LoopShutdownable { get; set; }
        public bool LoopShutdown { get; set; }
    }
    #endregion
}
