/*
 * A postbox with its folders, plus the response listing postboxes with a token; both lists start
 * empty.
 */
using System.Collections.Generic;

namespace SOLMELIN.beA
{
    public class beA_postbox
    {
        public string displayName = "";
        public List<beA_folder> folder = new List<beA_folder>();
        public string postboxSafeId = "";
    }
    public class GetPostboxesResponse
    {
        public List<beA_postbox> postboxes = new List<beA_postbox>();
        public string token = "";
    }
}
