/*
 * Sends route files from the PC to the device image and checks what the image holds afterwards.
 * Vcr builds files with a chosen signature, version, entries and checksum error. Enviar subscribes
 * to the static finish and progress events, starts the job through Correr and removes the handlers
 * in finally. Tests read the image file back to see what the service wrote, or that it left the
 * image unchanged.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Dalnolix.VibraCHECK.Service;
using Xunit;
using static Dalnolix.VibraCHECK.Tests.Dispositivo;

namespace Dalnolix.VibraCHECK.Tests
{
  public class EnviarRutasTests
  {
    /// <summary>
    /// Three entries followed by four zero bytes, the same ending Nueva's route has.
    /// </summary>
    private static readonly byte[] Entradas = { (byte)'P', 0x80, 0, 0, (byte)'E', 0xFF, 0xFF, 0xFF, (byte)'F', 0xFF, 0xFF, 0xFF, 0, 0, 0, 0 };

    /// <summary>A route file: the header, the entries and the sum of all before it.</summary>
    private static string Vcr(string firma, byte version, byte[] entradas, int errorDeSuma = 0)
    {
      // Signature chars become single bytes, followed by the version and the entries. A nonzero
      // errorDeSuma shifts the stored sum so it no longer matches.
      var data = firma.Select(c => (byte)c).Concat(new[] { version }).Concat(entradas).ToArray();
      int sum = data.Sum(b => b) + errorDeSuma;
      string archivo = Path.GetTempFileName();
      // Be keeps the low 16 bits big-endian, so sums above 65535 wrap.
      File.WriteAllBytes(archivo, data.Concat(Be(sum, 2)).ToArray());
      return archivo;
    }

    /// <summary>Sends as FormDownLoadProgress does; alProgreso runs on every progress event.</summary>
    private static VCKService.EResult Enviar(string archivo, Action alProgreso = null)
    {
      var fin = new ManualResetEvent(false);
      VCKService.__Delegate_OnDLFinish onFin = () => fin.Set();
      VCKService.__Delegate_OnDLProgress onProgreso = v => alProgreso?.Invoke();
      VCKService.OnDLFinish += onFin;
      VCKService.OnDLProgress += onProgreso;
      try
      {
        return Correr(() => VCKService.DownLoadFromFile(archivo), fin, VCKService.DownLoadResultado);
      }
      finally
      {
        VCKService.OnDLFinish -= onFin;
        VCKService.OnDLProgress -= onProgreso;
      }
    }

    [Fact]
    public void SendsTheRouteAndClearsTheAnalyses()
    {
      Enchufar(Nueva());
      var progreso = new System.Collections.Generic.List<int>();
      // A second progress handler, beside Enviar's, records every value so the test can check they
      // rise and end at 100.
      VCKService.__Delegate_OnDLProgress onProgreso = progreso.Add;
      VCKService.OnDLProgress += onProgreso;
      try
      {
        Assert.Equal(VCKService.EResult.OK, Enviar(Vcr("VCR", 1, Entradas)));
      }
      finally
      {
        VCKService.OnDLProgress -= onProgreso;
      }
      byte[] m = File.ReadAllBytes(Imagen);
      Assert.Equal(Entradas, m.Skip(0x100).Take(Entradas.Length));
      // The whole 0x4000-byte analysis area must read zero after the send.
      Assert.All(m.Skip(0x4000).Take(0x4000), b => Assert.Equal(0, b));
      Assert.True(progreso.Count > 2);
      Assert.Equal(progreso.OrderBy(v => v), progreso);
      Assert.Equal(100, progreso.Last());
    }

    [Fact]
    public void WhatIsNotARouteFileIsRefusedAndTheDeviceKeepsItsRoute()
    {
      Enchufar(Nueva());
      // 0x3F00 / 4 = 4032 four-byte entries plus a four-byte zero ending makes 16132 bytes, which
      // must be refused as too many.
      var demasiadas = Enumerable.Repeat(new byte[] { (byte)'P', 0x80, 0, 0 }, 0x3F00 / 4).SelectMany(e => e).Concat(new byte[4]).ToArray();
      // In order: wrong signature, wrong version, a sum off by one, entries with no zero ending,
      // and too many entries.
      var noRutas = new[]
      {
        Vcr("VCD", 1, Entradas),
        Vcr("VCR", 2, Entradas),
        Vcr("VCR", 1, Entradas, errorDeSuma: 1),
        Vcr("VCR", 1, Entradas.Take(12).ToArray()),
        Vcr("VCR", 1, demasiadas),
      };
      foreach (string archivo in noRutas)
        Assert.Equal(VCKService.EResult.FileTypeErr, Enviar(archivo));
      // The image still matches a fresh Nueva() byte for byte, so no refused file reached the
      // device.
      Assert.Equal(Nueva(), File.ReadAllBytes(Imagen));
    }

    [Fact]
    public void AFileThatCannotBeReadIsAFileError()
    {
      Enchufar(Nueva());
      // Neither a missing file nor a directory can be read as a route file.
      Assert.Equal(VCKService.EResult.FileErr, Enviar(Path.Combine(Path.GetTempPath(), "no-such-route.VCR")));
      Assert.Equal(VCKService.EResult.FileErr, Enviar(Path.GetTempPath()));
    }

    [Fact]
    public void CancelStopsTheSend()
    {
      Enchufar(Nueva());
      // Cancel is requested on the first progress event.
      Assert.Equal(VCKService.EResult.Cancel, Enviar(Vcr("VCR", 1, Entradas), VCKService.DownLoadCancel));
      // The worker is free again and the flag cleared for the next send.
      Assert.Equal(VCKService.EResult.OK, Enviar(Vcr("VCR", 1, Entradas)));
    }

    [Fact]
    public void UnpluggingDuringTheSendIsACommunicationError()
    {
      Enchufar(Nueva());
      // Deleting the image on the first progress event unplugs the device during the send.
      Assert.Equal(VCKService.EResult.ComErr, Enviar(Vcr("VCR", 1, Entradas), () => File.Delete(Imagen)));
    }

    [Fact]
    public void ASendStartsOnlyWhenConnectedAndIdle()
    {
      Enchufar(Nueva());
      string archivo = Vcr("VCR", 1, Entradas);
      var fin = new ManualResetEvent(false);
      VCKService.__Delegate_OnDLFinish onFin = () => fin.Set();
      VCKService.OnDLFinish += onFin;
      try
      {
        // Esperar retries until the worker accepts the job. A second call while that job runs must
        // return false.
        Esperar(() => VCKService.DownLoadFromFile(archivo));
        Assert.False(VCKService.DownLoadFromFile(archivo));
        Assert.True(fin.WaitOne(20000));
      }
      finally
      {
        VCKService.OnDLFinish -= onFin;
      }
      Desenchufar();
      // Once the device is unplugged, a send is refused straight away.
      Assert.False(VCKService.DownLoadFromFile(archivo));
    }
  }
}
