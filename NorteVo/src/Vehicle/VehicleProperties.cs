/*
 * Plain property-bag classes that hold one vehicle lookup result as a tree. StatusInformation
 * wraps the Lookup status, Performance groups torque, power, speed and acceleration, Consumption
 * groups three fuel figures, and VedRate groups rate bands. None of the types has logic,
 * constructors or validation, so every value is whatever the caller or a deserializer assigns.
 * Nested object properties stay null until set, so readers must null-check each level before
 * descending.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace NorteVo.Vehicle
{
    /// <summary>
    /// Declares no members, so an instance carries no data; only whether the reference is null or
    /// not can be observed.
    /// </summary>
    public class ExtraInformation
    {
    }

    public class DataKeys
    {
        public string Vrm { get; set; }
    }

    public class Lookup
    {
        public string StatusCode { get; set; }
        public string StatusMessage { get; set; }
        /// <summary>
        /// Typed as List&lt;object&gt;, so entries can be of any type and callers must check or
        /// cast each one before use.
        /// </summary>
        public List<object> AdviceTextList { get; set; }
    }

    public class StatusInformation
    {
        public Lookup Lookup { get; set; }
    }

    public class Dimensions
    {
        /// <summary>
        /// Decimal and int properties default to zero, so a dimension that was never set cannot be
        /// told apart from a genuine zero.
        /// </summary>
        public decimal UnladenWeight { get; set; }
        public string RigidArtic { get; set; }
        public string BodyShape { get; set; }
        public decimal PayloadVolume { get; set; }
        public decimal PayloadWeight { get; set; }
        public decimal Height { get; set; }
        public int NumberOfDoors { get; set; }
        public int NumberOfSeats { get; set; }
        public decimal KerbWeight { get; set; }
        public decimal GrossTrainWeight { get; set; }
        public decimal FuelTankCapacity { get; set; }
        public decimal LoadLength { get; set; }
        public decimal DataVersionNumber { get; set; }
        public decimal WheelBase { get; set; }
        public decimal CarLength { get; set; }
        public decimal Width { get; set; }
        public int NumberOfAxles { get; set; }
        public decimal GrossVehicleWeight { get; set; }
        public decimal GrossCombinedWeight { get; set; }
    }

    public class EuroNcap
    {
        public decimal Child { get; set; }
        public decimal Adult { get; set; }
        public decimal Pedestrian { get; set; }
    }

    public class Safety
    {
        public EuroNcap EuroNcap { get; set; }
    }

    public class ElectricVehicleBattery
    {
        public string Capacity { get; set; }
        public string ChargePort { get; set; }
        public string ChargeTime { get; set; }
        public string Type { get; set; }
    }

    public class Torque
    {
        /// <summary>
        /// Each unit is stored in its own property with no conversion between them, so FtLb and Nm
        /// can disagree if they are set inconsistently.
        /// </summary>
        public decimal FtLb { get; set; }
        public decimal Nm { get; set; }
        public decimal Rpm { get; set; }
    }

    public class Power
    {
        public decimal Bhp { get; set; }
        public decimal Rpm { get; set; }
        public decimal Kw { get; set; }
    }

    public class MaxSpeed
    {
        public decimal Kph { get; set; }
        public decimal Mph { get; set; }
    }

    public class Acceleration
    {
        public decimal Mph { get; set; }
        public decimal Kph { get; set; }
    }

    public class Performance
    {
        public Torque Torque { get; set; }
        public decimal NoiseLevel { get; set; }
        public decimal DataVersionNumber { get; set; }
        public Power Power { get; set; }
        public MaxSpeed MaxSpeed { get; set; }
        public decimal Co2 { get; set; }
        public decimal Particles { get; set; }
        public Acceleration Acceleration { get; set; }
    }

    /// <summary>
    /// Lkm and Mpg are independent, and setting one does not derive the other. ExtraUrban,
    /// UrbanCold and Combined share this shape but are distinct types, so one cannot be assigned
    /// where another is expected.
    /// </summary>
    public class ExtraUrban
    {
        public decimal Lkm { get; set; }
        public decimal Mpg { get; set; }
    }

    public class UrbanCold
    {
        public decimal Lkm { get; set; }
        public decimal Mpg { get; set; }
    }

    public class Combined
    {
        public decimal Lkm { get; set; }
        public decimal Mpg { get; set; }
    }

    public class Consumption
    {
        public ExtraUrban ExtraUrban { get; set; }
        public UrbanCold UrbanCold { get; set; }
        public Combined Combined { get; set; }
    }

    public class Mvris
    {
        public string ModelCode { get; set; }
        public string MakeCode { get; set; }
    }

    public class Dvla
    {
        public string Model { get; set; }
        public string Make { get; set; }
    }

    public class ClassificationDetails
    {
        public Smmt Smmt { get; set; }
        public Dvla Dvla { get; set; }
    }

    public class FirstYear
    {
        public decimal SixMonth { get; set; }
        public decimal TwelveMonth { get; set; }
    }

    public class YearTwoToSix
    {
        public decimal TwelveMonth { get; set; }
        public decimal SixMonth { get; set; }
    }

    public class PremiumVehicle
    {
        public YearTwoToSix YearTwoToSix { get; set; }
    }

    public class Standard
    {
        public decimal SixMonth { get; set; }
        public decimal TwelveMonth { get; set; }
    }

    /// <summary>
    /// Each band holds its six-month and twelve-month figures as separate decimals, and nothing
    /// here computes one from the other.
    /// </summary>
    public class VedRate
    {
        public FirstYear FirstYear { get; set; }
        public PremiumVehicle PremiumVehicle { get; set; }
        public Standard Standard { get; set; }
    }

    public class VehicleStatus
    {
        public MotVed MotVed { get; set; }
    }

    /// <summary>
    /// Like ExtraInformation, declares no members.
    /// </summary>
    public class V5CCertificateList
    {
    }

    public class KeeperChangesList
    {
        /// <summary>
        /// Defaults to zero when not set, which reads the same as a recorded count of zero.
        /// </summary>
        public int NumberOfPreviousKeepers { get; set; }
    }
}
