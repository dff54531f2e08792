/*
 * Plain record of a folder, nested under another by ParentFolderID, with an IsBatch flag.
 */
namespace DbSetup
{
    public class Folder
    {
        public decimal FolderID { get; set; }

        public string Name { get; set; }

        public string Description { get; set; }

        public decimal ParentFolderID { get; set; }

        public bool IsBatch { get; set; }
    }
}
