/*
 * Tests VCKService against recorder images handed to Enchufar. The images are built by Nueva, and
 * the tests check download results, the files written to a temporary folder, the counters and the
 * erase behaviour. Descargar attaches handlers to VCKService's static download events and runs one
 * download through Correr. It then detaches the handlers, so each call records only its own events
 * in eventos. xUnit builds a new instance for each test, so every test starts with an empty
 * eventos and its own folder.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Threading;
using Dalnolix.VibraCHECK.Service;
using Xunit;
using static Dalnolix.VibraCHECK.Tests.Dispositivo;

namespace Dalnolix.VibraCHECK.Tests
{
  public class MedicionesTests
  {
    /// <summary>
    /// Event labels in the order they were raised, such as "anl 1/1" or "ods 1 2"; the tests
    /// compare them as a whole.
    /// </summary>
    private readonly List<string> eventos = new List<string>();
    private readonly string carpeta = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;

    /// <summary>
    /// Downloads the recorder as FormUpLoadFdrProgress does: alError answers the clock error,
    /// alEntrada runs at each entry's event; the events raised are kept in eventos.
    /// </summary>
    private VCKService.EResult Descargar(Action alError = null, Action alEntrada = null)
    {
      // Set by OnULFdrFinish and handed to Correr together with UpLoadFdrResultado.
      var fin = new ManualResetEvent(false);
      VCKService.__Delegate_OnULFdrFinish onFin = () => fin.Set();
      VCKService.__Delegate_OnULFdrFechayHoraError onError = () => { eventos.Add("fecha"); alError?.Invoke(); };
      VCKService.__Delegate_OnULFdrAnalisisInit onAnalisis = (i, n) => { eventos.Add("anl " + i + "/" + n); alEntrada?.Invoke(); };
      VCKService.__Delegate_OnULFdrTendenciasInit onTendencias = () => { eventos.Add("tend"); alEntrada?.Invoke(); };
      VCKService.__Delegate_OnULFdrOdsInit onOds = (i, n) => { eventos.Add("ods " + i + " " + n); alEntrada?.Invoke(); };
      VCKService.OnULFdrFinish += onFin;
      VCKService.OnULFdrFechayHoraError += onError;
      VCKService.OnULFdrAnalisisInit += onAnalisis;
      VCKService.OnULFdrTendenciasInit += onTendencias;
      VCKService.OnULFdrOdsInit += onOds;
      try
      {
        return Correr(() => VCKService.UpLoadFdrInit(carpeta), fin, VCKService.UpLoadFdrResultado);
      }
      finally
      {
        // The events are static, so handlers left attached would keep adding to eventos and
        // running old callbacks in later downloads.
        VCKService.OnULFdrFinish -= onFin;
        VCKService.OnULFdrFechayHoraError -= onError;
        VCKService.OnULFdrAnalisisInit -= onAnalisis;
        VCKService.OnULFdrTendenciasInit -= onTendencias;
        VCKService.OnULFdrOdsInit -= onOds;
      }
    }

    /// <summary>
    /// Turns seconds after 2000-01-01 00:00:00 UTC into local time text; F(4060) is exactly one
    /// minute after F(4000).
    /// </summary>
    private static string F(int segundos)
    {
      return new DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(segundos).ToLocalTime()
        .ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
    }

    private string Leer(string archivo)
    {
      return File.ReadAllText(Path.Combine(carpeta, archivo));
    }

    [Fact]
    public void DownloadsOneFileAnEntry()
    {
      Enchufar(Nueva());
      Assert.Equal(VCKService.EResult.OK, Descargar());
      // Expects one analysis entry (1 of 1), then a trend entry, then an ods entry with arguments
      // 1 and 2.
      Assert.Equal(new[] { "anl 1/1", "tend", "ods 1 2" }, eventos);
      Assert.Equal(3, VCKService.UpLoadFdrCount);
      Assert.Equal(0, VCKService.UpLoadFdrErrorCount);
      // Each entry goes to its own file, numbered 001 to 003 in download order, with CRLF line
      // ends.
      Assert.Equal("VAR=6 DIR=A FECHA=" + F(3000) + " TIPO=ESPECTRO N=2\r\n20.5\r\n40.5\r\n", Leer("ANL001.DSF"));
      Assert.Equal(F(4000) + ";7\r\n" + F(4060) + ";-7\r\n", Leer("TEND002.DSF"));
      Assert.Equal("VAR=2 DIR=H FECHA=" + F(5000) + " TIPO=FORMA N=1\r\n3\r\n" +
                   "VAR=2 DIR=V FECHA=" + F(5001) + " TIPO=FORMA N=1\r\n4\r\n", Leer("ODS003.DSF"));
    }

    [Fact]
    public void EraseLeavesAnEmptyRecorder()
    {
      Enchufar(Nueva());
      Assert.Equal(VCKService.EResult.OK, VCKService.FdrClearTest());
      Assert.Equal(VCKService.EResult.OK, VCKService.FdrErase());
      // After the erase, the two bytes at 0x8000 of the image are zero, and the recorder then
      // reads as empty.
      Assert.Equal(new byte[2], new ArraySegment<byte>(File.ReadAllBytes(Imagen), 0x8000, 2));
      Assert.Equal(VCKService.EResult.FdrEmpty, VCKService.FdrClearTest());
      Assert.Equal(VCKService.EResult.OK, Descargar());
      Assert.Equal(0, VCKService.UpLoadFdrCount);

      // Once unplugged, both calls report ComErr instead of a result about the contents.
      Desenchufar();
      Assert.Equal(VCKService.EResult.ComErr, VCKService.FdrClearTest());
      Assert.Equal(VCKService.EResult.ComErr, VCKService.FdrErase());
    }

    [Fact]
    public void ANewerRecorderOrAnUnknownEntryIsAVersionError()
    {
      byte[] m = Nueva();
      m[0x8000] = 2;
      Enchufar(m);
      Assert.Equal(VCKService.EResult.VersionErr, Descargar());
      // Restoring the first byte keeps this second case apart from the first.
      m[0x8000] = 1;
      m[0x8002] = (byte)'X';
      Enchufar(m);
      Assert.Equal(VCKService.EResult.VersionErr, Descargar());
    }

    [Fact]
    public void FilesThatCannotBeWrittenAreCounted()
    {
      Enchufar(Nueva());
      // A folder with the output file's name blocks that write, yet the download still returns OK
      // and later files are written.
      Directory.CreateDirectory(Path.Combine(carpeta, "ANL001.DSF"));
      Assert.Equal(VCKService.EResult.OK, Descargar());
      Assert.Equal(3, VCKService.UpLoadFdrCount);
      Assert.Equal(1, VCKService.UpLoadFdrErrorCount);
      Assert.True(File.Exists(Path.Combine(carpeta, "ODS003.DSF")));
    }

    [Fact]
    public void TheClockCorrectionCancelAndUnplugging()
    {
      // Esperar waits until the service sees the recorder clock more than an hour behind UTC.
      Enchufar(Nueva(reloj: -7200));
      Esperar(() => VCKService.Fecha < DateTime.UtcNow.AddHours(-1));
      Assert.Equal(VCKService.EResult.OK, Descargar(() => VCKService.UpLoadFdrSetFecha(DateTime.Now)));
      Assert.Equal("fecha", eventos[0]);
      string tendencia = Leer("TEND002.DSF").Substring(0, 19);
      // Setting the clock to now shifts the trend time by about 7200 s; one second either way
      // allows for the moment the handler runs.
      Assert.Contains(tendencia, new[] { F(4000 + 7199), F(4000 + 7200), F(4000 + 7201) });

      // Cancelling from the clock-error handler ends the download as Cancel.
      Assert.Equal(VCKService.EResult.Cancel, Descargar(VCKService.UpLoadFdrCancel));
      Enchufar(Nueva());
      Assert.Equal(VCKService.EResult.Cancel, Descargar(alEntrada: VCKService.UpLoadFdrCancel));
      // Deleting the image during an entry turns the download into a communication error.
      Assert.Equal(VCKService.EResult.ComErr, Descargar(alEntrada: () => File.Delete(Imagen)));
    }
  }
}
