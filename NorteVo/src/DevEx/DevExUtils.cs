namespace NorteVo.DevEx
{
    public static class DevExUtils
    {
        /// <summary>The scheduler's resource-id XML for an appointment resource with this unique id.</summary>
        public static string DexEvAppointmentResource(int pResourceUniqueId)
        {
            return "<ResourceIds>\r\n<ResourceId Type=\"System.Int32\" Value=\"" + pResourceUniqueId + "\" />\r\n</ResourceIds>";
        }
    }
}
