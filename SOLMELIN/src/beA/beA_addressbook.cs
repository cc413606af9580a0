/*
 * Address book holding an identity list and a token, both initialised so neither starts null.
 */
using System.Collections.Generic;

namespace SOLMELIN.beA
{
    public class beA_addressBook
    {
        public List<beA_identity> address = new List<beA_identity>();
        public string token = "";
    }
}
