/*
 * Carries the result of a SQL operation: which SqlExceptionType case applied, a row count, and a
 * message.
 */
namespace DbSetup
{
    /// <summary>
    /// A class containing info about a SQL query after execution.
    /// </summary>
    public class SqlInformation
    {
        /// <summary>
        /// Success is the first member, so it is the enum's default value. A fresh SqlInformation
        /// therefore reports Success until SqlError is set.
        /// </summary>
        public enum SqlExceptionType
        {
            Success,
            TableNotFound,
            CouldNotConnectToServer,
            LoginFailed,
            ForeignKeyViolation,
            UniqueConstriantViolation,
            PrimaryKeyViolation,
            DatabaseAlreadyExists,
            CouldNotFindDB,
            CouldNotOpenDB,
            Others,
            DeletedDatabase
        }

        public SqlExceptionType SqlError { get; set; }
        public int NumberofRowsEffected { get; set; }
        public string ExceptionMessage { get; set; }
    }
}
