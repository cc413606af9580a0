/*
 * Maps the JSON key bex_Version onto Version, which defaults to an empty string.
 */
using Newtonsoft.Json;
using System;

namespace SOLMELIN.beA
{
    public class BexVersion
    {
        [JsonProperty("bex_Version")]
        public string Version = "";
    }
}
