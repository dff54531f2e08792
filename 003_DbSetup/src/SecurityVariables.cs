/*
 * Plain record of an ID, a LogOffTime string and a SecurityEnabled flag.
 */
namespace DbSetup
{
    public class SecurityVariables
    {
        public decimal SecurityVariableID { get; set; }

        public string LogOffTime { get; set; }

        public bool SecurityEnabled { get; set; }
    }
}
