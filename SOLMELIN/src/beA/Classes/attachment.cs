/*
 * Attachment record holding a type, a name and a full file name as strings.
 */
using System;
using System.Security.Cryptography;
using System.Security.Policy;

namespace SOLMELIN.beA.Classes
{
    public class Attachment
    {
        public string Type { get; set; }
        public string Name { get; set; }
        public string FullFileName { get; set; }
    }
}
