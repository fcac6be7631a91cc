/*
 * Names byte offsets 0 through 30 of a configuration record, one member per offset with no gaps or
 * repeats, nested in the partial DX80Device class.
 */
namespace SensorConfigurationTool
{
   public partial class DX80Device
   {
      public enum EEPROMLocations : byte
      {
          /// <summary>
          /// Two-byte settings take a Low member with the High member right after it, as
          /// SampleIntervalLow 3 and SampleIntervalHigh 4. These offsets do not line up with
          /// ExtendedControlParameters, where REPORT_INTERVAL is 4, the offset of
          /// SampleIntervalHigh here.
          /// </summary>
          HighSpeedMask          = 0,
          Enabled                = 1,
          IOType                 = 2,
          SampleIntervalLow      = 3,
          SampleIntervalHigh     = 4,
          ReportIntervalLow      = 5,
          ReportIntervalHigh     = 6,
          WarmupTime             = 7,
          SampleRising           = 8,
          SampleFalling          = 9,
          ActiveThresholdLow     = 10,
          ActiveThresholdHigh    = 11,
          HysteresisLow          = 12,
          HysteresisHigh         = 13,
          MultipleInReport       = 14,
          Voltage                = 15,
          Units                  = 16,
          PowerSupplyNumber      = 17,
          ReportType             = 18,
          DeltaLow               = 19,
          DeltaHigh              = 20,
          InvertIO               = 21,
          DefaultValueLow        = 22,
          DefaultValueHigh       = 23,
          FilterSetting          = 24,
          BaselineThresh_SerialConfig = 25,
          BaselineFilter         = 26,
          Misc                   = 27,
          CounterEnable          = 28,
          SerialMemoryAddress    = 29,
          InternalMapping        = 30,
      };

   }
}
