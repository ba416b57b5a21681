using System;
using Live.Stand.Hardware.Devices.Interfaces;
using Live.Stand.Hardware.Devices.GarroVik;
using Live.Stand.Hardware.Devices.Seldelia;
using Serilog;

namespace Live.Stand.Core
{
  /// <summary>
  /// The AdapterDeviceFactory class instantiates the available adapter device classes based on the given <see cref="AdapterDeviceType"/>.
  /// </summary>
  public static class AdapterDeviceFactory
  {
    /// <summary>
    /// Creates an instance of a control box adapter device using the <paramref name="adapterDeviceType"/>.
    /// </summary>
    /// <param name="adapterDeviceType">Determines the type of the returned control box adapter device.</param>
    /// <param name="logger">If set, logger is attached to created instance to log hardware changes.</param>
    /// <returns>A new instance that implements the <see cref="IAdapterDevice"/> interface.</returns>
    public static IAdapterDevice CreateAdapterDevice(AdapterDeviceType adapterDeviceType, ILogger logger = null)
    {
      // Only the two cables are built here, so the null return below is reached for Auto (which the
      // caller resolves first) and for a value cast from an integer outside the enum.
      switch (adapterDeviceType)
      {
        case AdapterDeviceType.BlackCable:
          return new SeldeliaAdapterCable(logger);

        case AdapterDeviceType.BlueCable:
          return new GarroVikAdapterCable(logger);
      }

      // Callers must check for null, because no exception is thrown for an unknown adapter type.
      return null;
    } // CreateAdapterDevice

    /// <summary>
    /// Converts a given <paramref name="displayUnit"/> into inch and returns the value rounded to one decimal place.
    /// </summary>
    /// <param name="displayUnit">The value to convert.</param>
    /// <param name="isUnitCm">Determines if the <paramref name="displayUnit"/> is given in cm.</param>
    /// <returns>The value in inch (inch is rounded to 1 decimal place).</returns>
    public static double ConvertDisplayUnitToInch(double displayUnit, bool isUnitCm)
    {
      var inch = displayUnit;
      if (isUnitCm)
      {
        // For example, 80 cm / 2.54 = 31.496 inches, which rounds to 31.5.
        inch = displayUnit / 2.54d;
      }
      // Math.Round uses banker's rounding by default, so a value exactly halfway rounds to the
      // even digit, as in 0.25 becoming 0.2.
      return Math.Round(inch, 1);
    } // ConvertDisplayUnitToInch

    /// <summary>
    /// Holds the available control box types.
    /// </summary>
    public static readonly string[] ControlBoxTypeStrings = new[] { "STAND.CONTROL C1", "STAND.CONTROL C2" };

    /// <summary>
    /// Describes the supported control box types.
    /// </summary>
    public enum AdapterDeviceType
    {
      /// <summary>
      /// The control box type is the black cable.
      /// </summary>
      BlackCable,
      /// <summary>
      /// The control box type is the blue cable.
      /// </summary>
      BlueCable,
      /// <summary>
      /// The cable that is present; the caller resolves it to one of the cables before creating it.
      /// </summary>
      Auto
    } // AdapterDeviceType
  } // AdapterDeviceFactory
} // Live.Stand.Core
