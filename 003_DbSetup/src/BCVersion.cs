/*
 * Plain record of an ID, a name and an integer TimeRemaining.
 */
namespace DbSetup
{
    public class BCVersion
    {
        public decimal BCVersionID { get; set; }

        public string BCVersionName { get; set; }

        public int TimeRemaining { get; set; }
    }
}
