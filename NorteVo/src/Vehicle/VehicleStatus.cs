namespace NorteVo.Vehicle
{
    public class Smmt
    {
        public Mvris Mvris { get; set; }
        public string Make { get; set; }
        public string Model { get; set; }
    }

    public class MotVed
    {
        public VedRate VedRate { get; set; }
        public string MotDue { get; set; }
        public string VedExpiryDate { get; set; }
    }
}
