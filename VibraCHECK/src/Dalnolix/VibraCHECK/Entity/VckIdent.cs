/*
 * Holds the identity a connected device reports: hardware and firmware names and versions, and a
 * serial number. Module.VCKMotor fills a new instance from the device's 22-byte ident block
 * through the internal setters and then publishes it as VCKService.m_Ident, so code outside the
 * assembly can only read it.
 */
namespace Dalnolix.VibraCHECK.Entity
{
  public class VckIdent
   {
      private  string m_HardwareName;    // Caracteres Hardware Versión
      private int m_HardwareVersion; // Versión Harware
      private  string m_FirmwareName;    // Caracteres Firmware Versión
      private int m_FirmwareVersion; // Versión Firmware
      private int m_SerialNumber;    // Número de serie

      public string HardwareName
      {
          get {  return m_HardwareName; }
      }

      public int HardwareVersion
      {
          get {  return  m_HardwareVersion; }
      }

      public string FirmwareName
      {
          get { return m_FirmwareName;  }
      }

      public int FirmwareVersion
      {
          get { return m_FirmwareVersion;  }
      }

      public int SerialNumber
      {
          get { return m_SerialNumber;  }
      }

      /// <summary>
      /// The setters are internal, so only code in this assembly, such as VCKMotor, can set the
      /// values. Names arrive with their trailing NUL padding already trimmed.
      /// </summary>
      internal void SetHardwareName(string value)
      {
          m_HardwareName = value;
      }

      internal void SetHardwareVersion(int value)
      {
          m_HardwareVersion = value;
      }

      internal void SetFirmwareName(string value)
      {
          m_FirmwareName = value;
      }
      internal void SetFirmwareVersion(int value)
      {
          m_FirmwareVersion = value;
      }
      /// <summary>
      /// The serial number is built from four big-endian ident bytes, so values from 0x80000000 up
      /// read as negative.
      /// </summary>
      internal void SetSerialNumber(int value)
      {
          m_SerialNumber = value;
      }
    }
}
