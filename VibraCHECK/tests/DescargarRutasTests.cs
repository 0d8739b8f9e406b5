/*
 * Runs the service's route download against the test device image, then checks the file it writes,
 * the events it raises and the counts it reports. Each test plugs in an image built by Nueva and
 * calls Descargar. Descargar subscribes to the service's static events, starts the job through
 * Correr and unsubscribes in finally, so handlers do not pile up across tests. Events go into the
 * per-instance eventos list, and xUnit makes a new instance for each test, so every test starts
 * with that list empty.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Dalnolix.VibraCHECK.Service;
using Xunit;
using static Dalnolix.VibraCHECK.Tests.Dispositivo;

namespace Dalnolix.VibraCHECK.Tests
{
  public class DescargarRutasTests
  {
    /// <summary>
    /// The handlers in Descargar fill this in the order the service raises the events: "fecha" for
    /// a clock error, "valores" when the values finish, and "i/n" at each analysis start.
    /// </summary>
    private readonly List<string> eventos = new List<string>();

    /// <summary>
    /// Downloads as FormUpLoadProgress does: alError answers the clock error, alAnalisis runs
    /// before each analysis; the events raised are kept in eventos.
    /// </summary>
    private VCKService.EResult Descargar(string archivo, Action alError = null, Action alAnalisis = null)
    {
      // The finish handler sets this. Correr waits up to 20 seconds on it before reading
      // UpLoadResultado, so the result is read only after the job has ended.
      var fin = new ManualResetEvent(false);
      VCKService.__Delegate_OnULFinish onFin = () => fin.Set();
      VCKService.__Delegate_OnULFechayHoraError onError = () => { eventos.Add("fecha"); alError?.Invoke(); };
      VCKService.__Delegate_OnULValoresFinish onValores = () => eventos.Add("valores");
      VCKService.__Delegate_OnULAnalisisInit onAnalisis = (i, n) => { eventos.Add(i + "/" + n); alAnalisis?.Invoke(); };
      VCKService.OnULFinish += onFin;
      VCKService.OnULFechayHoraError += onError;
      VCKService.OnULValoresFinish += onValores;
      VCKService.OnULAnalisisInit += onAnalisis;
      try
      {
        return Correr(() => VCKService.UpLoadInitToFile(archivo), fin, VCKService.UpLoadResultado);
      }
      finally
      {
        // The handlers are removed even when Correr throws, because the events are static and
        // later calls and tests share them.
        VCKService.OnULFinish -= onFin;
        VCKService.OnULFechayHoraError -= onError;
        VCKService.OnULValoresFinish -= onValores;
        VCKService.OnULAnalisisInit -= onAnalisis;
      }
    }

    /// <summary>
    /// Copies size bytes from addr of the image, or fewer if the image ends first.
    /// </summary>
    private static byte[] Trozo(byte[] m, int addr, int size)
    {
      return m.Skip(addr).Take(size).ToArray();
    }

    private static int Fecha(byte[] vcd, int registro)
    {
      // Reg writes a 4-byte int, three single bytes, a short and then the date, so the date sits
      // at 4+1+1+1+2 = 9 bytes into the record. In the file it appears 13 bytes after registro.
      return BitConverter.ToInt32(vcd, registro + 13);
    }

    [Fact]
    public void DownloadsTheRouteAndItsMeasuredAnalyses()
    {
      byte[] m = Nueva();
      Enchufar(m);
      string archivo = Path.GetTempFileName();
      Assert.Equal(VCKService.EResult.OK, Descargar(archivo));

      // Both route records have analyses, so the analysis events count 1/2 and then 2/2, after the
      // values event.
      Assert.Equal(new[] { "valores", "1/2", "2/2" }, eventos);
      Assert.Equal(new[] { 2, 1, 2, 1, 1, 0 }, new[] {
        VCKService.UpLoadPntCantidad(), VCKService.UpLoadPntNoMedidos(), VCKService.UpLoadEspCantidad(),
        VCKService.UpLoadEspNoMedidos(), VCKService.UpLoadFdoCantidad(), VCKService.UpLoadFdoNoMedidos() });
      // Each record is followed by its points at 3 bytes each. The first record has 4 points at
      // offset 0x100, giving 12 bytes from 0x4100. The second has 3 points at 0x10C, giving 9
      // bytes from 0x410C.
      var vcd = new byte[] { (byte)'V', (byte)'C', (byte)'D', 1 }
        .Concat(Trozo(m, 0x100, 24))
        .Concat(Trozo(m, 0x4000, Registro)).Concat(Trozo(m, 0x4100, 12))
        .Concat(Trozo(m, 0x4000 + Registro, Registro)).Concat(Trozo(m, 0x410C, 9)).ToArray();
      // The file ends with the sum of every earlier byte, written big-endian by Be, which keeps
      // only the low 16 bits.
      Assert.Equal(vcd.Concat(Be(vcd.Sum(b => b), 2)), File.ReadAllBytes(archivo));
    }

    [Fact]
    public void AClockOffAsksForTheDateWhichCorrectsTheDatesOrCancels()
    {
      // The device clock is set 7200 seconds back. The download starts only once the service shows
      // a time more than an hour behind UTC.
      Enchufar(Nueva(reloj: -7200));
      Esperar(() => VCKService.Fecha < DateTime.UtcNow.AddHours(-1));
      string archivo = Path.GetTempFileName();
      // The handler answers the clock error with the PC's time, so the service shifts the record
      // dates by about 7200 seconds.
      Assert.Equal(VCKService.EResult.OK, Descargar(archivo, () => VCKService.UpLoadFdrSetFecha(DateTime.Now)));
      Assert.Equal("fecha", eventos[0]);
      byte[] vcd = File.ReadAllBytes(archivo);
      // The records were dated 1000 and 2000, so after the correction they must fall within two
      // seconds of 8200 and 9200. The second record starts after the header (4), route (24), first
      // record (Registro) and its 12 point bytes.
      Assert.InRange(Fecha(vcd, 4 + 24), 1000 + 7198, 1000 + 7202);
      Assert.InRange(Fecha(vcd, 4 + 24 + Registro + 12), 2000 + 7198, 2000 + 7202);

      File.Delete(archivo);
      // The file was deleted first, so its absence shows that cancelling at the clock prompt wrote
      // nothing.
      Assert.Equal(VCKService.EResult.Cancel, Descargar(archivo, VCKService.UpLoadCancel));
      Assert.False(File.Exists(archivo));
    }

    [Fact]
    public void ARefusedRecordIsLeftOutOfTheFile()
    {
      byte[] m = Nueva();
      // Offset 4 is the byte Reg writes from mp, just after the leading int. Setting it to 5 on
      // the second record makes the service refuse that record.
      m[0x4000 + Registro + 4] = 5;
      Enchufar(m);
      string archivo = Path.GetTempFileName();
      Assert.Equal(VCKService.EResult.OK, Descargar(archivo));
      Assert.Equal(new[] { "valores", "1/1" }, eventos);
      Assert.Equal(0, VCKService.UpLoadFdoNoMedidos());
      // The file holds the header (4), route (24), one record (Registro) with its 12 point bytes,
      // and the 2-byte sum. The refused record and its 9 point bytes are left out.
      Assert.Equal(4 + 24 + Registro + 12 + 2, File.ReadAllBytes(archivo).Length);
    }

    [Fact]
    public void AFileThatCannotBeWrittenIsAFileError()
    {
      Enchufar(Nueva());
      // A directory path cannot be opened as a file.
      Assert.Equal(VCKService.EResult.FileErr, Descargar(Path.GetTempPath()));
    }

    [Fact]
    public void CancelOrUnpluggingStopsTheDownload()
    {
      Enchufar(Nueva());
      string archivo = Path.GetTempFileName();
      File.Delete(archivo);
      // Cancelling at the first analysis start gives Cancel. Deleting the image at that point
      // unplugs the device during the download and gives ComErr.
      Assert.Equal(VCKService.EResult.Cancel, Descargar(archivo, alAnalisis: VCKService.UpLoadCancel));
      Assert.Equal(VCKService.EResult.ComErr, Descargar(archivo, alAnalisis: () => File.Delete(Imagen)));
      Assert.False(File.Exists(archivo));
    }
  }
}
