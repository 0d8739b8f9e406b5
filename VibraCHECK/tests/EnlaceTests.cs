/*
 * Tests the service's link to the device image: the connect and disconnect events, the frame
 * checksum, the identity and clock read on connecting, and setting the device clock. Tests
 * subscribe to static events only inside try/finally, so later tests see no leftover handlers.
 */
using System;
using System.Linq;
using Dalnolix.VibraCHECK.Service;
using Xunit;
using static Dalnolix.VibraCHECK.Tests.Dispositivo;

namespace Dalnolix.VibraCHECK.Tests
{
  public class EnlaceTests
  {
    [Fact]
    public void ConnectsWithinASecondShowsTheClockAndDisconnectsWhenUnplugged()
    {
      // Plugging in and unplugging first leaves the service disconnected, so the counters see
      // exactly one connect and one disconnect.
      Enchufar(Nueva());
      Desenchufar();
      int conectado = 0, desconectado = 0;
      VCKService.__Delegate_OnConnected onC = () => conectado++;
      VCKService.__Delegate_OnDisconnected onD = () => desconectado++;
      VCKService.OnConnected += onC;
      VCKService.OnDisconnected += onD;
      try
      {
        var inicio = DateTime.UtcNow;
        Enchufar(Nueva(reloj: -3600));
        // Enchufar returns once the service reports connected, so this measures the connect time.
        Assert.True((DateTime.UtcNow - inicio).TotalSeconds < 1);
        Assert.InRange((VCKService.Fecha - DateTime.UtcNow.AddHours(-1)).TotalSeconds, -2, 2);
        Desenchufar();
        Assert.Equal(1, conectado);
        Assert.Equal(1, desconectado);
      }
      finally
      {
        VCKService.OnConnected -= onC;
        VCKService.OnDisconnected -= onD;
      }
    }

    [Fact]
    public unsafe void AFrameSumCoversAllButItsOwnTwoBytesAndWraps()
    {
      byte[] frame = Enumerable.Repeat((byte)0xFF, 300).ToArray();
      fixed (byte* p = frame)
      {
        // Summing 300 bytes of 0xFF while leaving out two gives 298 × 255 = 75990, which wraps to
        // 10454. A two-byte frame sums nothing.
        Assert.Equal(298 * 255 % 65536, Module.CheckSum(p, 300));
        Assert.Equal(0, Module.CheckSum(p, 2));
      }
    }

    [Fact]
    public void IdentComesFromTheDevice()
    {
      Desenchufar();
      Enchufar(Nueva(firmware: 35));
      Assert.Equal("VCK-T", VCKService.Ident.HardwareName);
      Assert.Equal(3, VCKService.Ident.HardwareVersion);
      Assert.Equal("FW-T", VCKService.Ident.FirmwareName);
      Assert.Equal(35, VCKService.Ident.FirmwareVersion);
      Assert.Equal(987654321, VCKService.Ident.SerialNumber);
    }

    [Fact]
    public void AjustarFechaSetsTheDeviceClockToThePcs()
    {
      Enchufar(Nueva(reloj: 5 * 3600));
      VCKService.AjustarFecha();
      Assert.InRange((VCKService.Fecha - DateTime.UtcNow).TotalSeconds, -2, 2);
      // The device keeps it: after unplugging and plugging back the clock is still the PC's.
      System.IO.File.Move(Imagen, Imagen + ".x");
      Esperar(() => !VCKService.Conectado);
      System.IO.File.Move(Imagen + ".x", Imagen);
      Esperar(() => VCKService.Conectado);
      Assert.InRange((VCKService.Fecha - DateTime.UtcNow).TotalSeconds, -2, 2);
    }
  }
}
