/*
 * Plain data holder for a team's id, name and active flag.
 */
using System.Data.SqlClient;

namespace SOLMELIN
{
    public class Team
    {
        public int ID { get; set; }
        public string Name { get; set; }
        public bool Active { get; set; }

    }
}
