/*
 * Defines the numeric codes that DX80Device code works with. They cover control codes for reading
 * and writing IO points, serial channels and a counter, and parameter numbers for per-point,
 * gateway, node, device, manufacturing and override settings. They also cover input and output
 * type and unit codes with display descriptions, and gateway register number ranges. Every enum
 * sits inside the partial DX80Device class, so outside code names them as DX80Device.InputType and
 * so on. Nothing here runs; the types hold values only. Several groups reuse the same numbers, so
 * a value means something only together with the group it was taken from.
 */
namespace SensorConfigurationTool
{
   public partial class DX80Device
   {
      //*****************************************************************************
      // Enums
      //*****************************************************************************
      public enum ExtendedControlCodes : byte
      {
         /// <summary>
         /// Write codes are 0x80 plus the IO number and read codes are 0xA0 plus it. WriteIO10 is
         /// 0x80 + 10 = 0x8A, and ReadIO10 is 0xAA. IO numbers 7 and 8 have no entry; their slots
         /// 0x87/0x88 and 0xA7/0xA8 carry the serial codes below.
         /// </summary>
         WriteIO01 = 0x81,
         WriteIO02 = 0x82,
         WriteIO03 = 0x83,
         WriteIO04 = 0x84,
         WriteIO05 = 0x85,
         WriteIO06 = 0x86,
         WriteIO09 = 0x89,
         WriteIO10 = 0x8A,
         WriteIO11 = 0x8B,
         WriteIO12 = 0x8C,
         WriteIO13 = 0x8D,
         WriteIO14 = 0x8E,

         /// <summary>
         /// Each read code is its write code with bit 0x20 added, so clearing that bit from a read
         /// code gives the write code for the same IO number.
         /// </summary>
         ReadIO01  = 0xA1,
         ReadIO02  = 0xA2,
         ReadIO03  = 0xA3,
         ReadIO04  = 0xA4,
         ReadIO05  = 0xA5,
         ReadIO06  = 0xA6,
         ReadIO09  = 0xA9,
         ReadIO10  = 0xAA,
         ReadIO11  = 0xAB,
         ReadIO12  = 0xAC,
         ReadIO13  = 0xAD,
         ReadIO14  = 0xAE,

         /// <summary>
         /// These fill the 0x87 and 0x88 positions between WriteIO06 and WriteIO09, mirrored at
         /// 0xA7 and 0xA8 in the read range.
         /// </summary>
         SerialWrite1 = 0x87,
         SerialWrite2 = 0x88,

         SerialRead1  = 0xA7,
         SerialRead2  = 0xA8,

         /// <summary>
         /// The counter codes continue the write range past WriteIO14. 0x90 is the only code in
         /// this enum outside 0x81-0x8F and 0xA1-0xAE.
         /// </summary>
         CounterLow  = 0x8F,
         CounterHigh = 0x90,
      }

   //LOGGERHEAD config register codes
   public enum ExtendedControlParameters : byte
   {
       /// <summary>
       /// Per-point parameter numbers run 0 to 27, one number per setting, unlike the Low/High
       /// offset pairs of EEPROMLocations. SAMPLE_INTERVAL is 3 in both, but REPORT_INTERVAL is 4
       /// here while ReportIntervalLow is 5 there, so a value cannot be cast between the two enums.
       /// </summary>
       FAST_SAMPLE = 0, //SET_CONFIG_OPTION_0 - bit 0	1:	1/64th	0:	Normal
       ENABLE_FLAG = 1, //SET_CONFIG_OPTION_0 - bit 8
       IO_TYPE = 2, //SET_CONFIG_OPTION_0 - bit 7-1
       SAMPLE_INTERVAL = 3, //SET_CONFIG_OPTION_0, sample interval in 130 usec increments
       REPORT_INTERVAL = 4, //SET_CONFIG_OPTION_0, report interval in .1 sec increments
       WARMUP_TIME = 5, //SET_CONFIG_OPTION_0, warmup time 100 msec increments
       DEMOD_RISING = 6, //SET_CONFIG_OPTION_0 Set rising sample time in 130 usec increments
       DEMOD_FALLING = 7, //Set falling sample time in 130 usec increments
       THRESHOLD = 8, //Active threshold
       HYSTERESIS = 9,
       PULSE_WIDTH = 10, //Event Report Pulse Width or Delay Between Samples
       SWITCH_POWER_VOLTAGE = 11, // SET_CONFIG_OPTION_1 bit 2-0.     0 = 5V, 1 = 12V, 2 = 15V, 3 = 24V
       UNITS = 12, //SET_CONFIG_OPTION_1 bit 6-3.
       POWER_SUPPLY_NUMBER = 13, //OPTION_1 bit 7.  0 = SW#1, 1 = SW#2
       REPORT_TYPE = 14, //SET_CONFIG_OPTION_2  bit 1-0.  0 = disabled, 1 = change only, 2 = multiple
       DELTA = 15, //SET_CONFIG_OPTION_2
       INVERT_FLAG = 16, //SET_CONFIG_OPTION_2, Inverts input/output
       DEFAULT_OUTPUT_VALUE = 17, //SET_CONFIG_OPTION_2, 
       FILTER_SCALE = 18, //SET_CONFIG_OPTION_3, 
       BACKGROUND_THRESHOLD_WITH_SCALE = 19, //SET_CONFIG_OPTION_3
       BACKGROUND_THRESHOLD = 20, //SET_CONFIG_OPTION_3
       BACKGROUND_SCALE = 21, // SET_CONFIG_OPTION_3
       SERIAL_CONFIG = 22, //SET_CONFIG_OPTION_3
       MISCELLANEOUS = 23, //SET_CONFIG_OPTION_3, 
       COUNTER_ENABLE = 24, //SET_CONFIG_OPTION_3
       DATA_CODE = 25, //SET_CONFIG_OPTION_3
       INTERNAL_OUTPUT_MAP = 26, //SET_CONFIG_OPTION_3
       RESERVED = 27, //SET_CONFIG_OPTION_3

       //System config
       //System Config & MFG Info

       //Gateway
       SYSTEM_GW_DYNAMIC_TDMA = 0x20,
       /// <summary>
       /// The gateway, node, device and manufacturing groups each start again at 0x20, so equal
       /// values stand for different settings per group. C# treats equal enum values as aliases. A
       /// comparison cannot tell SYSTEM_GW_NETWORK_ID from SYSTEM_ND_NETWORK_ID, ToString may
       /// return a name from any group, and one switch cannot hold two such names as case labels.
       /// </summary>
       SYSTEM_GW_NETWORK_ID = 0x21,
       SYSTEM_GW_CHANNEL_SEARCH_DWELL = 0x22,
       SYSTEM_GW_RF_TIMING_CTL = 0x23,
       SYSTEM_GW_POLLING_CODE = 0x24,
       SYSTEM_GW_MAX_FAIL_COUNT = 0x25,

       SYSTEM_GW_DEFAULTS_ENABLE = 0x26,

       SYSTEM_GW_VALID_MSG_COUNT = 0x27,
       SYSTEM_GW_MAX_FRAME_TIMING_OFFSET = 0x28,
       SYSTEM_GW_FREQUENCY_BAND = 0x29,
       SYSTEM_GW_ORTHOGONAL_NID_ENABLE = 0x2A,
       SYSTEM_GW_RADIO_MODE = 0x2B,
       SYSTEM_GW_INTERNAL_RC_ADJUST_CONTROL = 0x2C,
       SYSTEM_GW_HEART_BEAT_NODE_INTERVAL = 0x2D,
       SYSTEM_GW_HEART_BEAT_GATEWAY_INTERVAL = 0x2E,

       //Node
       SYSTEM_ND_NODE_ADDRESS = 0x20,
       /// <summary>
       /// Node numbers run without gaps from 0x20 to 0x38, so every gateway number also names a
       /// node setting. For example, 0x26 is both SYSTEM_GW_DEFAULTS_ENABLE and
       /// SYSTEM_ND_POWER_SAVE_ENABLE.
       /// </summary>
       SYSTEM_ND_NETWORK_ID = 0x21,
       SYSTEM_ND_OUT_OF_SYNC_COUNT = 0x22,
       SYSTEM_ND_PASSWORD = 0x23,
       SYSTEM_ND_OUT_OF_SYNC_TIME_ON = 0x24,
       SYSTEM_ND_OUT_OF_SYNC_TIME_OFF = 0x25,
       SYSTEM_ND_POWER_SAVE_ENABLE = 0x26,
       SYSTEM_ND_SPI_HANDSHAKING = 0x27,
       SYSTEM_ND_ASYNC_COUNTER_SAVE_CONTROL = 0x28,
       SYSTEM_ND_DEFAULTS_ENABLE = 0x29,
       SYSTEM_ND_LCD_TIMEOUT = 0x2A,
       SYSTEM_ND_MAX_FRAME_TIMING_OFFSET = 0x2B,
       SYSTEM_ND_FREQUENCY_BAND = 0x2C,
       SYSTEM_ND_DIP_SWITCH_CONTROL = 0x2D,
       SYSTEM_ND_EXTENDED_COFIG = 0x2E,
       SYSTEM_ND_ORTHOGONAL_NID_ENABLE = 0x2F,
       SYSTEM_ND_RADIO_MODE = 0x30,
       SYSTEM_ND_SERIAL_DEVICE = 0x31,
       SYSTEM_ND_SERIAL_TIMEOUT = 0x32,
       SYSTEM_ND_INTERNAL_RC_ADJUST_CONTROL = 0x33,
       SYSTEM_ND_ENTER_SECOND_STAGE_PASSIVE_SCAN_TIMEOUT = 0x34,
       SYSTEM_ND_SECOND_STAGE_PASSIVE_SCAN_ON_TIME = 0x35,
       SYSTEM_ND_SECOND_STAGE_PASSIVE_SCAN_OFF_TIME = 0x36,
       SYSTEM_ND_OUTPUT_WRITE_LOCK = 0x37,
       SYSTEM_ND_HEARTBEAT_ENABLED = 0x38,

       //Device config
       //Device Configuration
       DEVICE_BAT_THRESHOLD = 0x20,
       /// <summary>
       /// Device numbers run 0x20 to 0x36. Here 0x29 is at once DEVICE_LEFT_GREEN_LED_FUNCTION,
       /// SYSTEM_GW_FREQUENCY_BAND, SYSTEM_ND_DEFAULTS_ENABLE and
       /// MANUFACTURING_RF_FIRMWARE_NUMBER_BYTE_0_1, so callers must carry the group with the
       /// number.
       /// </summary>
       DEVICE_TEMP_THRESHOLD = 0x21,
       DEVICE_TEMP_LW_THRESHOLD = 0x22,
       DEVICE_LEFT_PUSHBUTTON_FUNCTION = 0x23,
       DEVICE_RIGHT_PUSHBUTTON_FUNCTION = 0x24,
       DEVICE_LEFT_ROTARY_SWITCH_FUNCTION = 0x25,
       DEVICE_RIGHT_ROTARY_SWITCH_FUNCTION = 0x26,
       DEVICE_LEFT_BANK_DIP_SWITCH_FUNCTION = 0x27,
       DEVICE_RIGHT_BANK_DIP_SWITCH_FUNCTION = 0x28,
       DEVICE_LEFT_GREEN_LED_FUNCTION = 0x29,
       DEVICE_RIGHT_YELLOW_LED_FUNCTION = 0x2A,
       DEVICE_LEFT_RED_LED_FUNCTION = 0x2B,
       DEVICE_RIGHT_RED_LED_FUNCTION = 0x2C,
       DEVICE_LCD_DISPLAY_FUNCTION = 0x2D,
       /// <summary>
       /// Values wider than two bytes take consecutive numbers, two bytes each, named by byte pair;
       /// bytes 0 to 5 of the augmented network ID use 0x2E, 0x2F and 0x30.
       /// </summary>
       DEVICE_AUGMENTED_NETWORK_ID_BYTE_0_1 = 0x2E,
       DEVICE_AUGMENTED_NETWORK_ID_BYTE_2_3 = 0x2F,
       DEVICE_AUGMENTED_NETWORK_ID_BYTE_4_5 = 0x30,
       DEVICE_BINDING_TIMEOUT_IN_SECONDS = 0x31,
       DEVICE_ENTER_BINDING_FROM_RUNTIME = 0x32,
       DEVICE_EXIT_BINDING_AND_SAVE = 0x33,
       DEVICE_EXIT_BINDING_AND_DO_NOT_SAVE = 0x34,
       DEVICE_PHOTO_BUTTON_SETUP = 0x35,
       DEVICE_PHOTO_BUTTON_PERIOD = 0x36,

       //Manufacturing Defaults
       MANUFACTURING_DEVICE_SERIAL_NUMBER_BYTE_0_1 = 0x20,
       /// <summary>
       /// Manufacturing numbers run 0x20 to 0x3C. Serial, part and number fields take three
       /// consecutive codes for bytes 0-5, while version fields take two, for bytes 0-3.
       /// </summary>
       MANUFACTURING_DEVICE_SERIAL_NUMBER_BYTE_2_3 = 0x21,
       MANUFACTURING_DEVICE_SERIAL_NUMBER_BYTE_4_5 = 0x22,
       MANUFACTURING_DEVICE_PART_NUMBER_BYTE_0_1 = 0x23,
       MANUFACTURING_DEVICE_PART_NUMBER_BYTE_2_3 = 0x24,
       MANUFACTURING_DEVICE_PART_NUMBER_BYTE_4_5 = 0x25,
       MANUFACTURING_DEVICE_DATE_CODE_BYTE_0_1 = 0x26,
       MANUFACTURING_DEVICE_DATE_CODE_BYTE_2_3 = 0x27,
       MANUFACTURING_DEVICE_DATE_CODE_BYTE_4_5 = 0x28,
       MANUFACTURING_RF_FIRMWARE_NUMBER_BYTE_0_1 = 0x29,
       MANUFACTURING_RF_FIRMWARE_NUMBER_BYTE_2_3 = 0x2A,
       MANUFACTURING_RF_FIRMWARE_NUMBER_BYTE_4_5 = 0x2B,
       MANUFACTURING_RF_FIRMWARE_VERSION_BYTE_0_1 = 0x2C,
       MANUFACTURING_RF_FIRMWARE_VERSION_BYTE_2_3 = 0x2D,
       MANUFACTURING_RF_EEPROM_NUMBER_BYTE_0_1 = 0x2E,
       MANUFACTURING_RF_EEPROM_NUMBER_BYTE_2_3 = 0x2F,
       MANUFACTURING_RF_EEPROM_NUMBER_BYTE_4_5 = 0x30,
       MANUFACTURING_RF_EEPROM_VERSION_BYTE_0_1 = 0x31,
       MANUFACTURING_RF_EEPROM_VERSION_BYTE_2_3 = 0x32,
       MANUFACTURING_LCD_FIRMWARE_NUMBER_BYTE_0_1 = 0x33,
       MANUFACTURING_LCD_FIRMWARE_NUMBER_BYTE_2_3 = 0x34,
       MANUFACTURING_LCD_FIRMWARE_NUMBER_BYTE_4_5 = 0x35,
       MANUFACTURING_LCD_FIRMWARE_VERSION_BYTE_0_1 = 0x36,
       MANUFACTURING_LCD_FIRMWARE_VERSION_BYTE_2_3 = 0x37,
       MANUFACTURING_LCD_EEPROM_NUMBER_BYTE_0_1 = 0x38,
       MANUFACTURING_LCD_EEPROM_NUMBER_BYTE_2_3 = 0x39,
       MANUFACTURING_LCD_EEPROM_NUMBER_BYTE_4_5 = 0x3A,
       MANUFACTURING_LCD_EEPROM_VERSION_BYTE_0_1 = 0x3B,
       MANUFACTURING_LCD_EEPROM_VERSION_BYTE_2_3 = 0x3C,

       //Override
       OVERRIDE_CONFIG_MSB_SET_TEST = (byte)0xE0,
       /// <summary>
       /// OVERRIDE_CONFIG_MSB_SET_TEST and OVERRIDE_CONFIG_FIELD_00 share 0xE0, and field n is 0xE0
       /// + n, so FIELD_10 is 0xEA. 0xE0 is binary 1110 0000, so every override number has its top
       /// three bits set. None of them can equal a number above, all of which are at most 0x3C.
       /// </summary>
       OVERRIDE_CONFIG_FIELD_00 = (byte)0xE0,
       OVERRIDE_CONFIG_FIELD_01 = (byte)0xE1,
       OVERRIDE_CONFIG_FIELD_02 = (byte)0xE2,
       OVERRIDE_CONFIG_FIELD_03 = (byte)0xE3,
       OVERRIDE_CONFIG_FIELD_04 = (byte)0xE4,
       OVERRIDE_CONFIG_FIELD_05 = (byte)0xE5,
       OVERRIDE_CONFIG_FIELD_06 = (byte)0xE6,
       OVERRIDE_CONFIG_FIELD_07 = (byte)0xE7,
       OVERRIDE_CONFIG_FIELD_08 = (byte)0xE8,
       OVERRIDE_CONFIG_FIELD_09 = (byte)0xE9,
       OVERRIDE_CONFIG_FIELD_10 = (byte)0xEA,
       OVERRIDE_CONFIG_FIELD_11 = (byte)0xEB,
       OVERRIDE_CONFIG_FIELD_12 = (byte)0xEC,
       OVERRIDE_CONFIG_FIELD_13 = (byte)0xED,
       OVERRIDE_CONFIG_FIELD_14 = (byte)0xEE,
       OVERRIDE_CONFIG_FIELD_15 = (byte)0xEF,
       OVERRIDE_CONFIG_FIELD_16 = (byte)0xF0,
       OVERRIDE_CONFIG_FIELD_17 = (byte)0xF1,
       OVERRIDE_CONFIG_FIELD_18 = (byte)0xF2,
       OVERRIDE_CONFIG_FIELD_19 = (byte)0xF3,
       OVERRIDE_CONFIG_FIELD_20 = (byte)0xF4,
       OVERRIDE_CONFIG_FIELD_21 = (byte)0xF5,
       OVERRIDE_CONFIG_FIELD_22 = (byte)0xF6,
       OVERRIDE_CONFIG_FIELD_23 = (byte)0xF7,
       OVERRIDE_CONFIG_FIELD_24 = (byte)0xF8,
       OVERRIDE_CONFIG_FIELD_25 = (byte)0xF9,
       OVERRIDE_CONFIG_FIELD_26 = (byte)0xFA,
       OVERRIDE_CONFIG_FIELD_27 = (byte)0xFB,
       OVERRIDE_CONFIG_FIELD_28 = (byte)0xFC,
       OVERRIDE_CONFIG_FIELD_29 = (byte)0xFD,
       OVERRIDE_CONFIG_FIELD_30 = (byte)0xFE,
       /// <summary>
       /// 0xFF is the largest value the byte backing allows, so FIELD_31 is the last field number
       /// that fits.
       /// </summary>
       OVERRIDE_CONFIG_FIELD_31 = (byte)0xFF,
   };

   //LOGGERHEAD io standard input and output types
   public enum InputType : byte
   {
      /// <summary>
      /// Each member carries a System.ComponentModel.DescriptionAttribute whose text reflection can
      /// read, and its value is the type code. No member is 0, so default(InputType) matches no
      /// name and Enum.IsDefined returns false for it.
      /// </summary>
      [System.ComponentModel.Description("NPN Input 1")]
      NPNIn1 = 1,
      [System.ComponentModel.Description("PNP Input 1")]
      PNPIn1 = 2,
      /// <summary>
      /// Inputs 1 to 4 interleave the two kinds: NPN input n is 2n - 1 and PNP input n is 2n, so
      /// NPNIn3 is 5 and PNPIn3 is 6.
      /// </summary>
      [System.ComponentModel.Description("NPN Input 2")]
      NPNIn2 = 3,
      [System.ComponentModel.Description("PNP Input 2")]
      PNPIn2 = 4,
      [System.ComponentModel.Description("NPN Input 3")]
      NPNIn3 = 5,
      [System.ComponentModel.Description("PNP Input 3")]
      PNPIn3 = 6,
      [System.ComponentModel.Description("NPN Input 4")]
      NPNIn4 = 7,
      [System.ComponentModel.Description("PNP Input 4")]
      PNPIn4 = 8,
      /// <summary>
      /// Codes jump from PulseIn2 at 10 to AsyncCounter1 at 13, leaving 11 and 12 without a name;
      /// the four counters then take 13 to 16.
      /// </summary>
      [System.ComponentModel.Description("Pulse Input 1")]
      PulseIn1 = 9,
      [System.ComponentModel.Description("Pulse Input 2")]
      PulseIn2 = 10,
      [System.ComponentModel.Description("Asynchronous Counter 1")]
      AsyncCounter1 = 13,
      [System.ComponentModel.Description("Asynchronous Counter 2")]
      AsyncCounter2 = 14,
      [System.ComponentModel.Description("Asynchronous Counter 3")]
      AsyncCounter3 = 15,
      [System.ComponentModel.Description("Asynchronous Counter 4")]
      AsyncCounter4 = 16,
      /// <summary>
      /// The multiple-input codes 25 and 26 sit just before the discrete input 5-8 block that
      /// starts at 27.
      /// </summary>
      [System.ComponentModel.Description("Multiple NPN input")]
      MultipleDiscreteNPN = 25,
      [System.ComponentModel.Description("Multiple PNP input")]
      MultipleDiscretePNP = 26,
      /// <summary>
      /// Discrete inputs 5-8 do not continue the 1-8 sequence: NPN 5-8 use odd codes 27-33, and PNP
      /// 5-8 the even codes 28-34 after them, as inputs 1-4 pair up.
      /// </summary>
      [System.ComponentModel.Description("NPN Input 5")]
      NPNIn5 = 27,
      [System.ComponentModel.Description("NPN Input 6")]
      NPNIn6 = 29,
      [System.ComponentModel.Description("NPN Input 7")]
      NPNIn7 = 31,
      [System.ComponentModel.Description("NPN Input 8")]
      NPNIn8 = 33,
      [System.ComponentModel.Description("PNP Input 5")]
      PNPIn5 = 28,
      [System.ComponentModel.Description("PNP Input 6")]
      PNPIn6 = 30,
      [System.ComponentModel.Description("PNP Input 7")]
      PNPIn7 = 32,
      [System.ComponentModel.Description("PNP Input 8")]
      PNPIn8 = 34,
      /// <summary>
      /// SDI12Comms at 59 follows K type input 3 at 58, listed further down. Thermistor inputs 1-4
      /// then run 60 to 63, while input 5 is far off at 92.
      /// </summary>
      [System.ComponentModel.Description("SDI-12")]
      SDI12Comms = 59,
      [System.ComponentModel.Description("Thermistor input 1")]
      ThermistorIn1 = 60,
      [System.ComponentModel.Description("Thermistor input 2")]
      ThermistorIn2 = 61,
      [System.ComponentModel.Description("Thermistor input 3")]
      ThermistorIn3 = 62,
      [System.ComponentModel.Description("Thermistor input 4")]
      ThermistorIn4 = 63,
      /// <summary>
      /// 100 Ohm RTD inputs 1-4 take 64-67, and R type thermocouple inputs 1-3 take 68-70, one code
      /// per input.
      /// </summary>
      [System.ComponentModel.Description("100 Ohm RTD input 1")]
      RTD_100_OhmIn1 = 64,
      [System.ComponentModel.Description("100 Ohm RTD input 2")]
      RTD_100_OhmIn2 = 65,
      [System.ComponentModel.Description("100 Ohm RTD input 3")]
      RTD_100_OhmIn3 = 66,
      [System.ComponentModel.Description("100 Ohm RTD input 4")]
      RTD_100_OhmIn4 = 67,
      [System.ComponentModel.Description("R type thermocouple input 1")]
      ThermocoupleR1 = 68,
      [System.ComponentModel.Description("R type thermocouple input 2")]
      ThermocoupleR2 = 69,
      [System.ComponentModel.Description("R type thermocouple input 3")]
      ThermocoupleR3 = 70,
      [System.ComponentModel.Description("R type thermocouple input 4")]
      ThermocoupleR4 = 79,
      /// <summary>
      /// The 10 Ohm RTD inputs follow R type input 3. R type input 4 is 79, after J and K input 4.
      /// </summary>
      [System.ComponentModel.Description("10 Ohm RTD input 1")]
      RTD_10_OhmIn1 = 71,
      [System.ComponentModel.Description("10 Ohm RTD input 2")]
      RTD_10_OhmIn2 = 72,
      [System.ComponentModel.Description("10 Ohm RTD input 3")]
      RTD_10_OhmIn3 = 73,
      [System.ComponentModel.Description("10 Ohm RTD input 4")]
      RTD_10_OhmIn4 = 74,
      /// <summary>
      /// Bridge inputs take 75 and 76, between the 10 Ohm RTD block and J type input 4 at 77.
      /// </summary>
      [System.ComponentModel.Description("Bridge Input 1")]
      BridgeIn1 = 75,
      [System.ComponentModel.Description("Bridge Input 2")]
      BridgeIn2 = 76,
      /// <summary>
      /// Input 4 thermocouples form their own run from 77 to 91, apart from the input 1-3 codes of
      /// the same types. The order is J, K, R, B, C, E, G, L, M, N, P, S, T, U, and 82 names no
      /// member.
      /// </summary>
      [System.ComponentModel.Description("J type thermocouple input 4")]
      ThermocoupleJ4 = 77,
      [System.ComponentModel.Description("K type thermocouple input 4")]
      ThermocoupleK4 = 78,
      [System.ComponentModel.Description("B type thermocouple input 4")]
      ThermocoupleB4 = 80,
      [System.ComponentModel.Description("C type thermocouple input 4")]
      ThermocoupleC4 = 81,
      [System.ComponentModel.Description("E type thermocouple input 4")]
      ThermocoupleE4 = 83,
      [System.ComponentModel.Description("G type thermocouple input 4")]
      ThermocoupleG4 = 84,
      [System.ComponentModel.Description("L type thermocouple input 4")]
      ThermocoupleL4 = 85,
      [System.ComponentModel.Description("M type thermocouple input 4")]
      ThermocoupleM4 = 86,
      [System.ComponentModel.Description("N type thermocouple input 4")]
      ThermocoupleN4 = 87,
      [System.ComponentModel.Description("P type thermocouple input 4")]
      ThermocoupleP4 = 88,
      [System.ComponentModel.Description("S type thermocouple input 4")]
      ThermocoupleS4 = 89,
      [System.ComponentModel.Description("T type thermocouple input 4")]
      ThermocoupleT4 = 90,
      [System.ComponentModel.Description("U type thermocouple input 4")]
      ThermocoupleU4 = 91,
      /// <summary>
      /// ThermistorIn5 at 92 is the highest code below 160. No input type uses 93 to 159, the span
      /// where every OutputType value lies.
      /// </summary>
      [System.ComponentModel.Description("Thermistor input 5")]
      ThermistorIn5 = 92,
      /// <summary>
      /// From here on, codes are listed out of numeric order.
      /// </summary>
      [System.ComponentModel.Description("Battery voltage")]
      BatteryVoltage = 55,
      /// <summary>
      /// J type inputs 1-3 take 52-54 and K type inputs 1-3 take 56-58, with BatteryVoltage at 55
      /// between them; the analog inputs below take 48-51.
      /// </summary>
      [System.ComponentModel.Description("J type thermocouple input 1")]
      ThermocoupleJ1 = 52,
      [System.ComponentModel.Description("J type thermocouple input 2")]
      ThermocoupleJ2 = 53,
      [System.ComponentModel.Description("J type thermocouple input 3")]
      ThermocoupleJ3 = 54,
      [System.ComponentModel.Description("K type thermocouple input 1")]
      ThermocoupleK1 = 56,
      [System.ComponentModel.Description("K type thermocouple input 2")]
      ThermocoupleK2 = 57,
      [System.ComponentModel.Description("K type thermocouple input 3")]
      ThermocoupleK3 = 58,
      /// <summary>
      /// These input-type codes, 177 and 178, are separate numbers from the SerialRead1 and
      /// SerialWrite1 control codes 0xA7 and 0x87.
      /// </summary>
      [System.ComponentModel.Description("Serial read")]
      SerialRead = 177,
      [System.ComponentModel.Description("Serial write")]
      SerialWrite = 178,
      [System.ComponentModel.Description("Analog Input 1")]
      AnalogIn1 = 48,
      [System.ComponentModel.Description("Analog Input 2")]
      AnalogIn2 = 49,
      [System.ComponentModel.Description("Analog Input 3")]
      AnalogIn3 = 50,
      [System.ComponentModel.Description("Analog Input 4")]
      AnalogIn4 = 51,
      /// <summary>
      /// Constant at 240 is the highest input code; the byte backing caps every code at 255.
      /// </summary>
      [System.ComponentModel.Description("Constant value")]
      Constant = 240,
      /// <summary>
      /// Codes 175 through 181 form one unbroken run, shared by these two with the serial codes
      /// above and the counter-clear and extended-logic codes at the end of the list.
      /// </summary>
      [System.ComponentModel.Description("Force sample and report")]
      ForceSampleReport = 179,
      [System.ComponentModel.Description("Set thresholds with offsets")]
      SetThreshWithOffset = 180,
      /// <summary>
      /// Types B, C, D, E, G, L, M, N, P, S, T and U take three consecutive codes each from 188.
      /// Input n of a type is its input 1 code plus n - 1, so ThermocoupleC1 is 191 and C3 is 193.
      /// D type has codes only in this run.
      /// </summary>
      [System.ComponentModel.Description("B type thermocouple input 1")]
      ThermocoupleB1 = 188,
      [System.ComponentModel.Description("B type thermocouple input 2")]
      ThermocoupleB2 = 189,
      [System.ComponentModel.Description("B type thermocouple input 3")]
      ThermocoupleB3 = 190,
      [System.ComponentModel.Description("C type thermocouple input 1")]
      ThermocoupleC1 = 191,
      [System.ComponentModel.Description("C type thermocouple input 2")]
      ThermocoupleC2 = 192,
      [System.ComponentModel.Description("C type thermocouple input 3")]
      ThermocoupleC3 = 193,
      [System.ComponentModel.Description("D type thermocouple input 1")]
      ThermocoupleD1 = 194,
      [System.ComponentModel.Description("D type thermocouple input 2")]
      ThermocoupleD2 = 195,
      [System.ComponentModel.Description("D type thermocouple input 3")]
      ThermocoupleD3 = 196,
      [System.ComponentModel.Description("E type thermocouple input 1")]
      ThermocoupleE1 = 197,
      [System.ComponentModel.Description("E type thermocouple input 2")]
      ThermocoupleE2 = 198,
      [System.ComponentModel.Description("E type thermocouple input 3")]
      ThermocoupleE3 = 199,
      [System.ComponentModel.Description("G type thermocouple input 1")]
      ThermocoupleG1 = 200,
      [System.ComponentModel.Description("G type thermocouple input 2")]
      ThermocoupleG2 = 201,
      [System.ComponentModel.Description("G type thermocouple input 3")]
      ThermocoupleG3 = 202,
      [System.ComponentModel.Description("L type thermocouple input 1")]
      ThermocoupleL1 = 203,
      [System.ComponentModel.Description("L type thermocouple input 2")]
      ThermocoupleL2 = 204,
      [System.ComponentModel.Description("L type thermocouple input 3")]
      ThermocoupleL3 = 205,
      [System.ComponentModel.Description("M type thermocouple input 1")]
      ThermocoupleM1 = 206,
      [System.ComponentModel.Description("M type thermocouple input 2")]
      ThermocoupleM2 = 207,
      [System.ComponentModel.Description("M type thermocouple input 3")]
      ThermocoupleM3 = 208,
      [System.ComponentModel.Description("N type thermocouple input 1")]
      ThermocoupleN1 = 209,
      [System.ComponentModel.Description("N type thermocouple input 2")]
      ThermocoupleN2 = 210,
      [System.ComponentModel.Description("N type thermocouple input 3")]
      ThermocoupleN3 = 211,
      [System.ComponentModel.Description("P type thermocouple input 1")]
      ThermocoupleP1 = 212,
      [System.ComponentModel.Description("P type thermocouple input 2")]
      ThermocoupleP2 = 213,
      [System.ComponentModel.Description("P type thermocouple input 3")]
      ThermocoupleP3 = 214,
      [System.ComponentModel.Description("S type thermocouple input 1")]
      ThermocoupleS1 = 215,
      [System.ComponentModel.Description("S type thermocouple input 2")]
      ThermocoupleS2 = 216,
      [System.ComponentModel.Description("S type thermocouple input 3")]
      ThermocoupleS3 = 217,
      [System.ComponentModel.Description("T type thermocouple input 1")]
      ThermocoupleT1 = 218,
      [System.ComponentModel.Description("T type thermocouple input 2")]
      ThermocoupleT2 = 219,
      [System.ComponentModel.Description("T type thermocouple input 3")]
      ThermocoupleT3 = 220,
      [System.ComponentModel.Description("U type thermocouple input 1")]
      ThermocoupleU1 = 221,
      [System.ComponentModel.Description("U type thermocouple input 2")]
      ThermocoupleU2 = 222,
      [System.ComponentModel.Description("U type thermocouple input 3")]
      ThermocoupleU3 = 223,
      /// <summary>
      /// FrequencyRead 163, the M-Gage codes 160, 161 and 164-167, and EnableRTS at 162 together
      /// fill 160-167, listed out of numeric order.
      /// </summary>
      [System.ComponentModel.Description("Frequency read")]
      FrequencyRead = 163,

      [System.ComponentModel.Description("M-Gage reading")]
      MGage = 160,
      [System.ComponentModel.Description("M-Gage baseline")]
      MGageBaseline = 161,
      [System.ComponentModel.Description("M-Gage configure")]
      MGageConfigure = 167,
      [System.ComponentModel.Description("M-Gage X axis")]
      MGageXAxis = 164,
      [System.ComponentModel.Description("M-Gage Y axis")]
      MGageYAxis = 165,
      [System.ComponentModel.Description("M-Gage Z axis")]
      MGageZAxis = 166,

      [System.ComponentModel.Description("Extended input logic")]
      ExtendedInputLogic = 181,

      [System.ComponentModel.Description("Enable RTS")]
      EnableRTS = 162,

      /// <summary>
      /// ClearSyncCounter is listed after ClearASYNCCounter but, at 175, is the lowest value of the
      /// 175-181 run.
      /// </summary>
      [System.ComponentModel.Description("Clear asynchronous counter")]
      ClearASYNCCounter = 176,

      [System.ComponentModel.Description("Clear synchronous counter")]
      ClearSyncCounter = 175,
   };

   /// <summary>
   /// Output codes use 96-109 and 128-131, none shared with InputType, so one type code tells input
   /// from output. No member is 0, so default(OutputType) names no output.
   /// </summary>
   public enum OutputType : byte
   {
      /// <summary>
      /// Analog output n is 127 + n, so AnalogOut3 is 130.
      /// </summary>
      [System.ComponentModel.Description("Analog output 1")]
      AnalogOut1 = 128,
      [System.ComponentModel.Description("Analog output 2")]
      AnalogOut2 = 129,
      [System.ComponentModel.Description("Analog output 3")]
      AnalogOut3 = 130,
      [System.ComponentModel.Description("Analog output 4")]
      AnalogOut4 = 131,
      /// <summary>
      /// Discrete outputs 1-4 are 96-99 but 5-8 are 103-106, with NMOS outputs 1-2 at 100-101 and
      /// MultipleDiscrete at 102 between them; NMOS outputs 3-4 follow SwitchPower 107 as 108-109.
      /// </summary>
      [System.ComponentModel.Description("Discrete output 1")]
      DiscreteOut1 = 96,
      [System.ComponentModel.Description("Discrete output 2")]
      DiscreteOut2 = 97,
      [System.ComponentModel.Description("Discrete output 3")]
      DiscreteOut3 = 98,
      [System.ComponentModel.Description("Discrete output 4")]
      DiscreteOut4 = 99,
      [System.ComponentModel.Description("Discrete output 5")]
      DiscreteOut5 = 103,
      [System.ComponentModel.Description("Discrete output 6")]
      DiscreteOut6 = 104,
      [System.ComponentModel.Description("Discrete output 7")]
      DiscreteOut7 = 105,
      [System.ComponentModel.Description("Discrete output 8")]
      DiscreteOut8 = 106,
      [System.ComponentModel.Description("NMOS output 1")]
      NMOSOut1 = 100,
      [System.ComponentModel.Description("NMOS output 2")]
      NMOSOut2 = 101,
      [System.ComponentModel.Description("NMOS output 3")]
      NMOSOut3 = 108,
      [System.ComponentModel.Description("NMOS output 4")]
      NMOSOut4 = 109,
      [System.ComponentModel.Description("Switch power output")]
      SwitchPower = 107,
      [System.ComponentModel.Description("Multiple discrete output")]
      MultipleDiscrete = 102,
   };

   /// <summary>
   /// Input and output units agree only on 0-4. From 5 on, the same number means different units: 6
   /// is TempC here but ZeroTo20maSignedAnalog in OutputUnits, and 11 is AsyncCounter16 against
   /// Counter16bit. A unit value should therefore not be cast from one enum to the other.
   /// </summary>
   public enum InputUnits : byte
   {
      [System.ComponentModel.Description("Raw")]
      Raw = 0,
      [System.ComponentModel.Description("4-20ma")]
      FourTo20ma = 1,
      [System.ComponentModel.Description("0-20ma")]
      ZeroTo20ma = 2,
      [System.ComponentModel.Description("Discrete")]
      Discrete = 3,
      /// <summary>
      /// No input unit is 5: codes jump from ZeroTo10V at 4 to TempC at 6, while OutputUnits does
      /// use 5.
      /// </summary>
      [System.ComponentModel.Description("0-10V")]
      ZeroTo10V = 4,
      [System.ComponentModel.Description("Degrees C")]
      TempC = 6,
      [System.ComponentModel.Description("Degrees F")]
      TempF = 7,
      [System.ComponentModel.Description("Low resolution degrees C")]
      LowResTempC = 8,
      [System.ComponentModel.Description("Low resolution degrees F")]
      LowResTempF = 9,
      /// <summary>
      /// The wider counter takes the smaller code: 10 for 32 bit, 11 for 16 bit.
      /// </summary>
      [System.ComponentModel.Description("32 bit asynchronous counter")]
      AsyncCounter32 = 10,
      [System.ComponentModel.Description("16 bit asynchronous counter")]
      AsyncCounter16 = 11
   };

   /// <summary>
   /// Output units run 0 to 12 with no gaps, so any value above 12 names no member.
   /// </summary>
   public enum OutputUnits : byte
   {
      [System.ComponentModel.Description("Raw")]
      Raw = 0,
      [System.ComponentModel.Description("4-20ma")]
      FourTo20ma = 1,
      [System.ComponentModel.Description("0-20ma")]
      ZeroTo20ma = 2,
      [System.ComponentModel.Description("Discrete")]
      Discrete = 3,
      [System.ComponentModel.Description("0-10V")]
      ZeroTo10V = 4,
      /// <summary>
      /// Signed and unsigned variants of a range are not adjacent. 0-20ma signed is 6 and unsigned
      /// 7, but 0-10V signed is 5 and unsigned 10, and 4-20ma unsigned is 12, after its signed A
      /// and B variants at 8 and 9.
      /// </summary>
      [System.ComponentModel.Description("0-10V signed analog")]
      ZeroTo10VSignedAnalog = 5,
      [System.ComponentModel.Description("0-20ma signed analog")]
      ZeroTo20maSignedAnalog = 6,
      [System.ComponentModel.Description("0-20ma unsigned analog")]
      ZeroTo20maUnsignedAnalog = 7,
      [System.ComponentModel.Description("4-20ma signed analog A")]
      FourTo20maSignedAnalogA = 8,
      [System.ComponentModel.Description("4-20ma signed analog B")]
      FourTo20maSignedAnalogB = 9,
      [System.ComponentModel.Description("0-10V unsigned analog")]
      ZeroTo10VUnsignedAnalog = 10,
      [System.ComponentModel.Description("16 bit counter")]
      Counter16bit = 11,
      [System.ComponentModel.Description("4-20ma unsigned analog")]
      FourTo20maUnsignedAnalog = 12
   };

   /// <summary>
   /// Register numbers come as Begin/End pairs from 6601 to 8048, past the byte range, hence the
   /// ushort backing.
   /// </summary>
   public enum GatewaySpecialRegisters : ushort
   {
      /// <summary>
      /// Each discrete block has End = Begin + 2, and blocks start 10 apart. Discrete input n
      /// begins at 6601 + 10n, so input 3 spans 6631-6633. Outputs keep the stride from 6691 = 6601
      /// + 90 for output 1 to 6751 for output 7, and this status block takes the n = 0 slot.
      /// </summary>
      BitPackedStatusBegin = 6601,
      BitPackedStatusEnd = 6603,
      DiscreteInput1Begin = 6611,
      DiscreteInput1End = 6613,
      DiscreteInput2Begin = 6621,
      DiscreteInput2End = 6623,
      DiscreteInput3Begin = 6631,
      DiscreteInput3End = 6633,
      DiscreteInput4Begin = 6641,
      DiscreteInput4End = 6643,
      DiscreteInput5Begin = 6651,
      DiscreteInput5End = 6653,
      DiscreteInput6Begin = 6661,
      DiscreteInput6End = 6663,
      DiscreteInput7Begin = 6671,
      DiscreteInput7End = 6673,
      DiscreteInput8Begin = 6681,
      DiscreteInput8End = 6683,
      DiscreteOutput1Begin = 6691,
      DiscreteOutput1End = 6693,
      DiscreteOutput2Begin = 6701,
      DiscreteOutput2End = 6703,
      DiscreteOutput3Begin = 6711,
      DiscreteOutput3End = 6713,
      DiscreteOutput4Begin = 6721,
      DiscreteOutput4End = 6723,
      DiscreteOutput5Begin = 6731,
      DiscreteOutput5End = 6733,
      DiscreteOutput6Begin = 6741,
      DiscreteOutput6End = 6743,
      DiscreteOutput7Begin = 6751,
      DiscreteOutput7End = 6753,
      /// <summary>
      /// Analog input blocks start 150 apart at 6801, 6951, 7101 and 7251, and each End is Begin +
      /// 47, as with the status block 7851-7898.
      /// </summary>
      AnalogInput1Begin = 6801,
      AnalogInput1End = 6848,
      AnalogInput2Begin = 6951,
      AnalogInput2End = 6998,
      AnalogInput3Begin = 7101,
      AnalogInput3End = 7148,
      AnalogInput4Begin = 7251,
      AnalogInput4End = 7298,
      StatusRegisterBegin = 7851,
      StatusRegisterEnd = 7898,
      /// <summary>
      /// All four analog outputs share 8001 and 8048, so their Begin names alias one value, as do
      /// their End names. A value of 8001 cannot show which output it belongs to, and ToString may
      /// return any of the four names.
      /// </summary>
      AnalogOutput1Begin = 8001,
      AnalogOutput1End = 8048,
      AnalogOutput2Begin = 8001,
      AnalogOutput2End = 8048,
      AnalogOutput3Begin = 8001,
      AnalogOutput3End = 8048,
      AnalogOutput4Begin = 8001,
      AnalogOutput4End = 8048,
   };
}
}
