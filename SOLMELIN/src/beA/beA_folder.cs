/*
 * Folder record whose fields all start as empty strings rather than null.
 */
namespace SOLMELIN.beA
{
    public class beA_folder
    {
        public string id = "";
        public string name = "";
        public string postboxSafeId = "";
        public string type = "";
        public string parentFolderId = "";
    }
}
