/*
 * Shape of an invitation record: self link, agent reference, services, status and DateTime stamps.
 */
using System;

namespace SOLMELIN.HMRC.Agents
{
    public class invitationResponse
    {
        public Links _links { get; set; }
        public DateTime created { get; set; }
        public DateTime updated { get; set; }
        public string arn { get; set; }
        public System.Collections.Generic.List<string> service { get; set; }
        public string status { get; set; }
    }

    /// <summary>
    /// Links and Self nest the record's own href as _links.self.href.
    /// </summary>
    public class Links
    {
        public Self self { get; set; }
    }

    public class Self
    {
        public string href { get; set; }
    }
}
