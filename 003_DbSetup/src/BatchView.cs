/*
 * Holds one batch view as six decimal IDs with plain get and set. Each ID matches in type the
 * like-named ID of Program, Synoptic, Trend, Alarm and Recipe in this namespace, so a view is
 * assembled by matching numbers rather than holding objects.
 */
namespace DbSetup
{
    public class BatchView
    {
        /// <summary>
        /// None of the IDs is nullable, so an unset link reads as 0, not null, and cannot be told
        /// apart from an ID of 0 by this class alone.
        /// </summary>
        private decimal batchViewID;
        private decimal programID;
        private decimal synopticID;
        private decimal trendID;
        private decimal alarmID;
        private decimal recipeID;

        public decimal BatchViewID
        {
            get
            {
                return batchViewID;
            }
            set
            {
                batchViewID = value;
            }
        }

        public decimal ProgramID
        {
            get
            {
                return programID;
            }
            set
            {
                programID = value;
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
}
