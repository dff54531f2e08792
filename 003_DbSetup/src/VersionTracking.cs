namespace DbSetup
{
    /// <summary>
    /// A class to keep track of revision strings for various classes.
    /// </summary>
    class VersionTracking
    {
        /// <summary>
        /// The revision string for Databesetup.
        /// </summary>
        public string RevisionString = "DbSetup revision Beta1, March 19, 2009";
    }
}
