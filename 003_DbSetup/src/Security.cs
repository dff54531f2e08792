/*
 * Declares two data holders with no logic. Security links a user name and an access level to a
 * recipe ID, and RunningBatches pairs a batch ID and name with a running flag.
 */
namespace DbSetup
{
    public class Security
    {
        public decimal SecurityID { get; set; }
        public string UserName { get; set; }
        public string AccessLevel { get; set; }
        public decimal RecipeID { get; set; }
    }

    public class RunningBatches
    {
        private decimal batchID;
        private string batchName;
        /// <summary>
        /// Defaults to false, so a new RunningBatches reads as not running until Running is set.
        /// </summary>
        private bool running;

        public decimal BatchID
        {
            get
            {
                return this.batchID;
            }
            set
            {
                this.batchID = value;
            }
        }
        public string BatchName
        {
            get
            {
                return this.batchName;
            }
            set
            {
                this.batchName = value;
            }
        }

        public bool Running
        {
            get
            {
                return this.running;
            }
            set
            {
                this.running = value;
            }
        }
    }
}
