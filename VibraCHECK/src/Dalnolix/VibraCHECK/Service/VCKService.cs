/*
 * Wraps a device link run by Module behind one static API, and uses the device's own names for its
 * members. Init creates the events and the critical section and starts two background threads: the
 * connection loop and the worker. DownLoadFromFile and the two UpLoad calls clear their cancel
 * flag and pass a name and a function code through Iniciar, which signals the worker. The Raise
 * methods fire the static events, and the getters read the results and counters that Module holds.
 * Init must run before any job is started.
 */
using System;
using System.Threading;
using Dalnolix.VibraCHECK.Entity;

namespace Dalnolix.VibraCHECK.Service
{
  public class VCKService
  {
    /// <summary>
    /// Results come from Module integers by a plain cast. Cancel is 1 even though it is declared
    /// last, and any other integer becomes an unnamed EResult value instead of failing.
    /// </summary>
    public enum EResult { OK = 0, ComErr = 2, VersionErr = 3, FileErr = 4, FileTypeErr = 5, FdrEmpty = 6, Cancel = 1 };

    public delegate void __Delegate_OnConnected();
    /// <summary>
    /// Every event is static and shared by the whole process, and any call to the VCKService
    /// constructor sets all of them back to null.
    /// </summary>
    public static event __Delegate_OnConnected OnConnected;

    public delegate void __Delegate_OnDisconnected();
    public static event __Delegate_OnDisconnected OnDisconnected;

    public delegate void __Delegate_OnDLProgress(Int32 Value);
    public static event __Delegate_OnDLProgress OnDLProgress;

    public delegate void __Delegate_OnDLFinish();
    public static event __Delegate_OnDLFinish OnDLFinish;

    public delegate void __Delegate_OnULProgress(Int32 Value);
    public static event __Delegate_OnULProgress OnULProgress;

    public delegate void __Delegate_OnULFinish();
    public static event __Delegate_OnULFinish OnULFinish;

    public delegate void __Delegate_OnULFechayHoraError();
    public static event __Delegate_OnULFechayHoraError OnULFechayHoraError;

    public delegate void __Delegate_OnULValoresFinish();
    public static event __Delegate_OnULValoresFinish OnULValoresFinish;

    public delegate void __Delegate_OnULAnalisisInit(Int32 AnlIdx, Int32 AnlCant);
    public static event __Delegate_OnULAnalisisInit OnULAnalisisInit;


    public delegate void __Delegate_OnULFdrProgress(Int32 Value);
    public static event __Delegate_OnULFdrProgress OnULFdrProgress;

    public delegate void __Delegate_OnULFdrFinish();
    public static event __Delegate_OnULFdrFinish OnULFdrFinish;

    public delegate void __Delegate_OnULFdrFechayHoraError();
    public static event __Delegate_OnULFdrFechayHoraError OnULFdrFechayHoraError;

    public delegate void __Delegate_OnULFdrAnalisisInit(Int32 AnlIdx, Int32 AnlCant);
    public static event __Delegate_OnULFdrAnalisisInit OnULFdrAnalisisInit;

    public delegate void __Delegate_OnULFdrTendenciasInit();
    public static event __Delegate_OnULFdrTendenciasInit OnULFdrTendenciasInit;

    public delegate void __Delegate_OnULFdrOdsInit(Int32 EnyIdx, Int32 MedCant);
    public static event __Delegate_OnULFdrOdsInit OnULFdrOdsInit;



    /// <summary>
    /// Creates the service's events and the link's critical section and starts the connection
    /// loop (VCKMotorThread) and the worker (VCKSrvMotorThread), each on a thread of its own.
    /// </summary>
    public static unsafe void Init()
    {
      Module.CreateFinishEvent();
      Module.CreateSrvStartEvent();
      Module.CreateSrvEndEvent();
      Module.InitializeCriticalSection(Module.m_Enlace);
      // The flag is set before either thread starts, so the connection loop sees it as true from
      // its first pass; End clears it.
      Module.m_DoMotor = true;
      Thread motor = new Thread(() => Module.VCKMotorThread(null));
      // Background threads do not keep the process alive once the foreground threads have ended.
      motor.IsBackground = true;
      motor.Start();
      Thread worker = new Thread(() => Module.VCKSrvMotorThread(null));
      worker.IsBackground = true;
      worker.Start();
    }

    /// <summary>
    /// Sets the device clock to the PC's; Fecha follows it at once.
    /// </summary>
    public static void AjustarFecha()
    {
      Int32 segundos = Module.VckSegundos(System.DateTime.UtcNow);
      // m_VckDate changes only when VckFechaAjustar returns true, so a refused adjustment leaves
      // Fecha showing the old device time.
      if (Module.VckFechaAjustar(segundos))
        Module.m_VckDate = segundos;
    }

    /// <summary>
    /// Hands a job to the worker: False when not connected or when the worker is busy (taking the
    /// end event marks it busy until the job ends).
    /// </summary>
    private static unsafe Boolean Iniciar(String Name, Int32 Function)
    {
      // A zero timeout polls without blocking. A result other than 0 means the end event could not
      // be taken, so a job is still running and this call is refused.
      if (!Module.m_Conectado || Module.WaitForSingleObject(Module.m_VckSrvEndEvent, 0) != 0)
        return false;
      // The name and the function code are stored before the start event is set, so the worker
      // finds both ready as soon as it wakes.
      Module.Stringcpy(Module.m_VckFileName, Name, Module.MAX_PATH - 1);
      Module.m_VckSrvFunction = Function;
      Module.SetEvent(Module.m_VckSrvStrEvent);
      return true;
    }

    public static Boolean DownLoadFromFile(String FileName)
    {
      // The flag is cleared before the job is handed over, so an earlier DownLoadCancel does not
      // stop the new job straight away.
      Module.m_VckDLCancel = false;
      return Iniciar(FileName, Module.vfCommDL);
    }

    public static Boolean UpLoadInitToFile(String FileName)
    {
      // As with the download, the flag is cleared first, so only a cancel issued after this call
      // affects the new upload.
      Module.m_VckULCancel = false;
      return Iniciar(FileName, Module.vfCommUL);
    }

    public static Boolean UpLoadFdrInit(String Path)
    {
      // This flag is separate from the plain upload flag, so UpLoadCancel does not stop this job.
      Module.m_VckULFDRCancel = false;
      return Iniciar(Path, Module.vfCommULFdr);
    }

    /// <summary>
    /// The date the user gave, as the PC's local time: the running download adds its difference
    /// from the device clock to every date it writes.
    /// </summary>
    public static void UpLoadFdrSetFecha(System.DateTime Fecha)
    {
      // For example, if the given date works out to 1,000,100 seconds and m_VckDate is 1,000,000,
      // the correction is +100 seconds. The value is fixed by the device time at the moment of
      // this call.
      Module.m_FechaCorreccion = Module.VckSegundos(Fecha.ToUniversalTime()) - Module.m_VckDate;
    }

    public static void End()
    {
      // End only clears the flag and returns at once. It does not wait for either thread, and it
      // does not release the events or the critical section.
      Module.m_DoMotor = false;
    }

    public static Boolean Conectado
    {
      get { return Module.m_Conectado; }
    }

    internal static VckIdent m_Ident;

    public static VckIdent Ident
    {
      get { return m_Ident; }
    }

    public static System.DateTime Fecha
    {
      get
      {
        // The device counts whole seconds from 2000-01-01 00:00. The result has
        // DateTimeKind.Unspecified.
        return new System.DateTime(2000, 1, 1).AddSeconds(Module.m_VckDate);
      }
    }

    public static void DownLoadCancel()
    {
      Module.m_VckDLCancel = true;
    }

    public static EResult DownLoadResultado()
    {
      // This returns whatever code Module holds right now, so it only means something for a
      // download once that download has stored its code.
      return (EResult)Module.m_VckDLResultado;
    }

    public static void UpLoadCancel()
    {
      Module.m_VckULCancel = true;
    }

    public static EResult UpLoadResultado()
    {
      return (EResult)Module.m_VckULResultado;
    }

    /// <summary>
    /// This getter and the five after it return Module counters as they are at the moment of the
    /// call. The plain upload job uses them for its totals and its not-measured counts.
    /// </summary>
    public static Int32 UpLoadPntCantidad()
    {
      return Module.m_PntCant;
    }

    public static Int32 UpLoadPntNoMedidos()
    {
      return Module.m_PntNMed;
    }

    public static Int32 UpLoadEspCantidad()
    {
      return Module.m_EspCant;
    }

    public static Int32 UpLoadEspNoMedidos()
    {
      return Module.m_EspNMed;
    }

    public static Int32 UpLoadFdoCantidad()
    {
      return Module.m_FdoCant;
    }

    public static Int32 UpLoadFdoNoMedidos()
    {
      return Module.m_FdoNMed;
    }

    public static void UpLoadFdrCancel()
    {
      Module.m_VckULFDRCancel = true;
    }

    public static EResult UpLoadFdrResultado()
    {
      return (EResult)Module.m_VckULFdrResultado;
    }

    public static Int32 UpLoadFdrCount
    {
      // Together with UpLoadFdrErrorCount, this is a Module counter read with no lock, so during a
      // running job it may lag behind.
      get { return Module.m_UpLoadCount; }
    }

    public static Int32 UpLoadFdrErrorCount
    {
      get { return Module.m_UpLoadErrCount; }
    }


    public static EResult FdrClearTest()
    {
      // This runs directly on the caller's thread rather than through Iniciar, so neither the busy
      // check nor the connection check here applies to it.
      return (EResult)Module.VCKSrvFdrClearTest();
    }


    public static EResult FdrErase()
    {
      return (EResult)Module.VCKSrvFdrErase();
    }

    public VCKService()
    {
      // Constructing an instance drops every handler that was subscribed before, including
      // handlers that other parts of the program added.
      OnConnected = null;
      OnDisconnected = null;
      OnDLProgress = null;
      OnDLFinish = null;
      OnULProgress = null;
      OnULFinish = null;
      OnULFechayHoraError = null;
      OnULValoresFinish = null;
      OnULAnalisisInit = null;
      OnULFdrProgress = null;
      OnULFdrFinish = null;
      OnULFdrFechayHoraError = null;
      OnULFdrAnalisisInit = null;
      OnULFdrTendenciasInit = null;
      OnULFdrOdsInit = null;
    }

    /// <summary>
    /// C# lets only the declaring class invoke an event, so these internal wrappers are how other
    /// code in the assembly fires them. Each handler runs synchronously on whichever thread calls
    /// the wrapper.
    /// </summary>
    internal static void RaiseOnConnected()
    {
      raise_OnConnected();
    }

    internal static void RaiseOnDisconnected()
    {
      raise_OnDisconnected();
    }

    internal static void RaiseOnDLProgress(Int32 Value)
    {
      raise_OnDLProgress(Value);
    }

    internal static void RaiseOnDLFinish()
    {
      raise_OnDLFinish();
    }

    internal static void RaiseOnULProgress(Int32 Value)
    {
      raise_OnULProgress(Value);
    }

    internal static void RaiseOnULFinish()
    {
      raise_OnULFinish();
    }

    internal static void RaiseOnULFechayHoraError()
    {
      raise_OnULFechayHoraError();
    }

    internal static void RaiseOnULValoresFinish()
    {
      raise_OnULValoresFinish();
    }

    /// <summary>
    /// AnlIdx and AnlCant are passed to handlers unchanged, and this class does not check their
    /// range.
    /// </summary>
    internal static void RaiseOnULAnalisisInit(Int32 AnlIdx, Int32 AnlCant)
    {
      raise_OnULAnalisisInit(AnlIdx, AnlCant);
    }

    internal static void RaiseOnULFdrProgress(Int32 Value)
    {
      raise_OnULFdrProgress(Value);
    }

    internal static void RaiseOnULFdrFinish()
    {
      raise_OnULFdrFinish();
    }

    internal static void RaiseOnULFdrFechayHoraError()
    {
      raise_OnULFdrFechayHoraError();
    }

    internal static void RaiseOnULFdrAnalisisInit(Int32 AnlIdx, Int32 AnlCant)
    {
      raise_OnULFdrAnalisisInit(AnlIdx, AnlCant);
    }

    internal static void RaiseOnULFdrTendenciasInit()
    {
      raise_OnULFdrTendenciasInit();
    }

    /// <summary>
    /// EnyIdx and MedCant are forwarded as given.
    /// </summary>
    internal static void RaiseOnULFdrOdsInit(Int32 EnyIdx, Int32 MedCant)
    {
      raise_OnULFdrOdsInit(EnyIdx, MedCant);
    }

    protected static void raise_OnConnected()
    {
      // Copying the delegate to a local first means an unsubscribe on another thread between the
      // null check and the call cannot leave handler null.
      __Delegate_OnConnected handler = OnConnected;
      if (handler != null)
        handler();
    }

    protected static void raise_OnDisconnected()
    {
      __Delegate_OnDisconnected handler = OnDisconnected;
      if (handler != null)
        handler();
    }

    protected static void raise_OnDLProgress(Int32 Value)
    {
      __Delegate_OnDLProgress handler = OnDLProgress;
      if (handler != null)
        handler(Value);
    }

    protected static void raise_OnDLFinish()
    {
      __Delegate_OnDLFinish handler = OnDLFinish;
      if (handler != null)
        handler();
    }

    protected static void raise_OnULProgress(Int32 Value)
    {
      __Delegate_OnULProgress handler = OnULProgress;
      if (handler != null)
        handler(Value);
    }

    protected static void raise_OnULFinish()
    {
      __Delegate_OnULFinish handler = OnULFinish;
      if (handler != null)
        handler();
    }

    protected static void raise_OnULFechayHoraError()
    {
      __Delegate_OnULFechayHoraError handler = OnULFechayHoraError;
      if (handler != null)
        handler();
    }

    protected static void raise_OnULValoresFinish()
    {
      __Delegate_OnULValoresFinish handler = OnULValoresFinish;
      if (handler != null)
        handler();
    }

    protected static void raise_OnULAnalisisInit(Int32 AnlIdx, Int32 AnlCant)
    {
      __Delegate_OnULAnalisisInit handler = OnULAnalisisInit;
      if (handler != null)
        handler(AnlIdx, AnlCant);
    }

    protected static void raise_OnULFdrProgress(Int32 Value)
    {
      __Delegate_OnULFdrProgress handler = OnULFdrProgress;
      if (handler != null)
        handler(Value);
    }

    protected static void raise_OnULFdrFinish()
    {
      __Delegate_OnULFdrFinish handler = OnULFdrFinish;
      if (handler != null)
        handler();
    }

    protected static void raise_OnULFdrFechayHoraError()
    {
      __Delegate_OnULFdrFechayHoraError handler = OnULFdrFechayHoraError;
      if (handler != null)
        handler();
    }

    protected static void raise_OnULFdrAnalisisInit(Int32 AnlIdx, Int32 AnlCant)
    {
      __Delegate_OnULFdrAnalisisInit handler = OnULFdrAnalisisInit;
      if (handler != null)
        handler(AnlIdx, AnlCant);
    }

    protected static void raise_OnULFdrTendenciasInit()
    {
      __Delegate_OnULFdrTendenciasInit handler = OnULFdrTendenciasInit;
      if (handler != null)
        handler();
    }

    /// <summary>
    /// As in the other raise methods, the local copy guards against the event being cleared between
    /// the null check and the call.
    /// </summary>
    protected static void raise_OnULFdrOdsInit(Int32 EnyIdx, Int32 MedCant)
    {
      __Delegate_OnULFdrOdsInit handler = OnULFdrOdsInit;
      if (handler != null)
        handler(EnyIdx, MedCant);
    }
  }
}
