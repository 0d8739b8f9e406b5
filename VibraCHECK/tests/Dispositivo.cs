using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Dalnolix.VibraCHECK.Service;
using Xunit;

namespace Dalnolix.VibraCHECK.Tests
{
  /// <summary>
  /// The device for the tests: an image file, as DESIGN.md lays it out, that VCK_DEVICE names,
  /// with the service started once for the process.
  /// </summary>
  internal static class Dispositivo
  {
    public static readonly string Imagen = Path.Combine(Path.GetTempPath(), "vck-tests-" + Process.GetCurrentProcess().Id + ".vck");
    public const int Registro = 33;

    static Dispositivo()
    {
      Environment.SetEnvironmentVariable("VCK_DEVICE", Imagen);
      VCKService.Init();
    }

    public static int Segundos(DateTime utc)
    {
      return (int)(utc - new DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds;
    }

    /// <summary>
    /// Ident, a route (P measured, P not, E record 0, F record 1, E not) with its two records,
    /// and a recorder with an analysis, two trends and an ODS test of two measurements.
    /// </summary>
    public static byte[] Nueva(int firmware = 42, int reloj = 0)
    {
      var m = new byte[0x10000];
      Poner(m, 0, 'V', 'C', 'K', '-', 'T', 0, 0, 0, 3, 'F', 'W', '-', 'T', 0, 0, 0, 0, firmware);
      Poner(m, 0x12, Be(987654321, 4));
      Poner(m, 0x16, Be(reloj, 4));
      Poner(m, 0x100, 'P', 0, 0, 100, 'P', 0x80, 0, 0, 'E', 0, 0, 0, 'F', 0, 0, 1, 'E', 0xFF, 0xFF, 0xFF, 0, 0, 0, 0);
      Poner(m, 0x4000, Reg(0, 2, 0, 4, 0x100, 1000, 1.0, 0.5));
      Poner(m, 0x4000 + Registro, Reg(1, 0, 1, 3, 0x10C, 2000, 0.0, 1.0));
      Poner(m, 0x4100, Be(2, 3), Be(4, 3), Be(6, 3), Be(8, 3), Be(-1, 3), Be(0, 3), Be(1, 3));
      Poner(m, 0x8000, 1, 3, 'A');
      Poner(m, 0x8003, Reg(0, 4, 2, 2, 0x800, 3000, 0.5, 2.0));
      Poner(m, 0x8003 + Registro, 'T', 0, 2, Be(4000, 4), Be(7, 3), Be(4060, 4), Be(-7, 3));
      Poner(m, 0x8003 + Registro + 17, 'O', 2, Reg(1, 1, 0, 1, 0x806, 5000, 0, 1), Reg(1, 1, 1, 1, 0x809, 5001, 0, 1));
      Poner(m, 0x8800, Be(10, 3), Be(20, 3), Be(3, 3), Be(4, 3));
      return m;
    }

    public static byte[] Reg(byte mp, sbyte var, sbyte dir, short puntos, int offset, int fecha, double voffset, double escala)
    {
      var s = new MemoryStream();
      var w = new BinaryWriter(s);
      w.Write(1); w.Write(mp); w.Write(var); w.Write(dir); w.Write(puntos); w.Write(offset); w.Write(fecha); w.Write(voffset); w.Write(escala);
      return s.ToArray();
    }

    public static byte[] Be(int value, int size)
    {
      var b = new byte[size];
      for (int i = size - 1; i >= 0; i--, value >>= 8)
        b[i] = (byte)value;
      return b;
    }

    /// <summary>Writes bytes, chars, ints and byte arrays one after another from addr.</summary>
    public static void Poner(byte[] m, int addr, params object[] data)
    {
      foreach (object d in data)
        foreach (byte b in d as byte[] ?? new[] { Convert.ToByte(d) })
          m[addr++] = b;
    }

    /// <summary>Plugs the image in and waits for the service to connect.</summary>
    public static void Enchufar(byte[] m)
    {
      File.WriteAllBytes(Imagen, m);
      Esperar(() => VCKService.Conectado);
    }

    public static void Desenchufar()
    {
      File.Delete(Imagen);
      Esperar(() => !VCKService.Conectado);
    }

    /// <summary>
    /// Starts a job as soon as the worker takes it (once it has signalled the end of the last
    /// one) and waits for the job's finish event.
    /// </summary>
    public static VCKService.EResult Correr(Func<bool> iniciar, WaitHandle fin, Func<VCKService.EResult> resultado)
    {
      Esperar(iniciar);
      Assert.True(fin.WaitOne(20000));
      return resultado();
    }

    public static void Esperar(Func<bool> condicion, int ms = 5000)
    {
      var reloj = Stopwatch.StartNew();
      while (!condicion())
      {
        Assert.True(reloj.ElapsedMilliseconds < ms, "timed out");
        Thread.Sleep(10);
      }
    }
  }
}
