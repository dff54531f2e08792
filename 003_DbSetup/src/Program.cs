/*
 * Holds one element of a program view under the ProgramTable region. It records its place through
 * X1, Y1, X2 and Y2, up to two loops, two string parameters, four optional integer inputs, a
 * value, and text fields. ProgramID and RecipeID use backing fields while the rest are
 * auto-properties; none checks its input.
 */
namespace DbSetup
{
    #region "ProgramTable"
    public class Program
    {
       private decimal programID;
       
       private decimal recipeID;

        public decimal RecordID { get; set; }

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

        public string ProgramViewName { get; set; }

        public string Element { get; set; }

        /// <summary>
        /// Nullable, as is LoopID2, so an element may refer to zero, one or two loops.
        /// </summary>
        public decimal? LoopID1 { get; set; }

        public decimal? LoopID2 { get; set; }

        public string Param1 { get; set; }

        public string Param2 { get; set; }

        public int X1 { get; set; }

        public int X2 { get; set; }

        public int Y1 { get; set; }

        public int Y2 { get; set; }

        public int? Input1 { get; set; }

        public int? Input2 { get; set; }

        public int? Input3 { get; set; }

        public int? Input4 { get; set; }

        public bool Active { get; set; }

        public float? Value { get; set; }

        public string ProgramText { get; set; }

        public string Comments { get; set; }

        public string ErrorText { get; set; }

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
