/*
 * Carries the stored fields of one batch as plain get/set properties, with no checks or logic of
 * its own. The decimal IDs link the batch to a recipe and to a folder by number only, and each
 * reads 0 until it is set.
 */
using System;

namespace DbSetup
{
    public class Batch
    {
        private decimal batchID;
        private string batchName;
        private string description;
        private decimal recipeID;
        /// <summary>
        /// Nullable, so a batch with no data-log interval set (null) stays distinct from one whose
        /// interval is 0.
        /// </summary>
        private int? dataLogInterval;
        private string owner;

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
        public string Description
        {
            get
            {
                return this.description;
            }
            set
            {
                this.description = value;
            }
        }
        public decimal RecipeID
        {
            get
            {
                return this.recipeID;
            }
            set
            {
                this.recipeID = value;
            }
        }
        public int? DataLogInterval
        {
            get
            {
                return this.dataLogInterval;
            }
            set
            {
                this.dataLogInterval = value;
            }
        }
        public string Owner
        {
            get
            {
                return this.owner;
            }
            set
            {
                this.owner = value;
            }
        }

        /// <summary>
        /// The property has the same name as its type, which C# allows. It reads DateTime.MinValue
        /// until it is assigned.
        /// </summary>
        public DateTime DateTime { get; set; }
        
        public bool DisplayDecimalHours { get; set; }

        public decimal FolderID { get; set; }
    }
}
