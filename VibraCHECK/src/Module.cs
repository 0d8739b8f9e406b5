/*
 * Drives a VibraCHECK device through the ftd2xx library and runs its transfer jobs. VCKMotorThread
 * polls VCKMotor every 100 ms to connect, read the ident and clock, and notice a lost link.
 * VCKSrvMotorThread waits on the start event and runs the job chosen by m_VckSrvFunction: sending
 * a VCR route file, saving route and analyses as a VCD file, or exporting the recorder as DSF text
 * files. Every request goes through VckTransaccion under m_Enlace, so the two threads never
 * interleave frames. Jobs move memory through VckMover in 256-byte blocks, which checks the job's
 * cancel flag and turns m_Movidos over m_Total into progress events.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Dalnolix.VibraCHECK.Service;
using EResult = Dalnolix.VibraCHECK.Service.VCKService.EResult;

//---------------------------------------------------------------------------
// VCK functions  a usar como wrappers en el servicio
//---------------------------------------------------------------------------

internal partial class Module
{
    /// <summary>
    /// Job codes read from m_VckSrvFunction by VCKSrvMotor, Cancelado and Progreso. VCKSrvMotor
    /// runs no job for any other value.
    /// </summary>
    internal const int vfCommDL = 1;
    internal const int vfCommUL = 2;
    internal const int vfCommULFdr = 3;

    /// <summary>
    /// All imports use PreserveSig, so each returns the raw status or pointer. For the FT_ calls, 0
    /// means success, which is what VckTransaccion and VCKMotor test for.
    /// </summary>
    [DllImport("msvcrt.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe sbyte* strncpy(sbyte* dest, sbyte* src, uint count);
    [DllImport("ftd2xx.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_Read(void* ftHandle, void* buffer, uint bytesToRead, uint* bytesReturned);
    [DllImport("ftd2xx.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_Write(void* ftHandle, void* buffer, uint bytesToWrite, uint* bytesWritten);
    [DllImport("kernel32.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void LeaveCriticalSection(_RTL_CRITICAL_SECTION* criticalSection);
    [DllImport("kernel32.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void EnterCriticalSection(_RTL_CRITICAL_SECTION* criticalSection);
    [DllImport("msvcrt.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int fclose(_iobuf* stream);
    [DllImport("msvcrt.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint fwrite(void* buffer, uint size, uint count, _iobuf* stream);
    [DllImport("msvcrt.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe _iobuf* fopen(sbyte* filename, sbyte* mode);
    [DllImport("msvcrt.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern int _finite(double x);
    [DllImport("kernel32.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int SetEvent(void* hEvent);
    [DllImport("kernel32.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint WaitForSingleObject(void* hHandle, uint milliseconds);
    [DllImport("kernel32.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void Sleep(uint milliseconds);
    [DllImport("ftd2xx.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_SetTimeouts(void* ftHandle, uint readTimeout, uint writeTimeout);
    [DllImport("ftd2xx.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_SetDataCharacteristics(void* ftHandle, byte wordLength, byte stopBits, byte parity);
    [DllImport("ftd2xx.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_Close(void* ftHandle);
    [DllImport("ftd2xx.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_SetBaudRate(void* ftHandle, uint baudRate);
    [DllImport("ftd2xx.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_Open(int deviceNumber, void** ftHandle);
    [DllImport("msvcrt.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint fread(void* buffer, uint size, uint count, _iobuf* stream);
    [DllImport("kernel32.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint SignalObjectAndWait(void* hObjectToSignal, void* hObjectToWaitOn, uint milliseconds, int alertable);
    [DllImport("kernel32.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void InitializeCriticalSection(_RTL_CRITICAL_SECTION* criticalSection);
    [DllImport("kernel32.dll")]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* CreateEventA(_SECURITY_ATTRIBUTES* eventAttributes, int manualReset, int initialState, sbyte* name);

    /// <summary>
    /// Adds every byte except the last two, where frames and files keep the sum, wrapping modulo
    /// 65536. For example, bytes 01 02 FF followed by two sum bytes give 0x0102. Sizes below 3 give
    /// 0.
    /// </summary>
    public static unsafe ushort CheckSum(byte* buffer, uint size)
    {
        ushort sum = 0;
        for (uint i = 0; i + 2 < size; ++i)
            sum += buffer[i];
        return sum;
    }


    /// <summary>
    /// Reads three big-endian bytes and sign-extends from bit 23: 00 01 00 gives 256, FF FF FF
    /// gives -1, and 80 00 00 gives -0x800000.
    /// </summary>
    public static unsafe int word2long(strU24* Src)
    {
        int result;

        result = (*(byte*)Src * 256 + *((byte*)Src + 1)) * 256 + *((byte*)Src + 2);
        if (*(sbyte*)Src < 0)
            result |= unchecked((int)0xFF000000);
        return result;
    }


    /// <summary>
    /// Creates an auto-reset, unsignaled, unnamed event; VCKMotorThread sets it once, when its loop
    /// ends.
    /// </summary>
    public static unsafe void CreateFinishEvent()
    {
        m_FinishEvent = CreateEventA(null, 0, 0, null);
    }

    /// <summary>
    /// Creates the auto-reset start event that VCKSrvMotorThread waits on; each signal releases the
    /// thread for one job.
    /// </summary>
    public static unsafe void CreateSrvStartEvent()
    {
        m_VckSrvStrEvent = CreateEventA(null, 0, 0, null);
    }

    /// <summary>
    /// Auto-reset like the start event, but created signaled. VCKSrvMotorThread sets it again each
    /// time it goes back to waiting.
    /// </summary>
    public static unsafe void CreateSrvEndEvent()
    {
        m_VckSrvEndEvent = CreateEventA(null, 0, 1, null);
    }


    /// <summary>
    /// Copies at most Len bytes. As with strncpy, Dest is not null-terminated when Src is Len
    /// characters or longer. The temporary ANSI copy is freed after the copy.
    /// </summary>
    public static unsafe void Stringcpy(sbyte* Dest, string Src, int Len)
    {
        // The conversion uses the system ANSI code page, so characters outside it may be replaced.
        IntPtr ipsrc = Marshal.StringToHGlobalAnsi(Src);
        strncpy(Dest, (sbyte*)ipsrc, (uint)Len);
        Marshal.FreeHGlobal(ipsrc);
    }

    /// <summary>
    /// True when every one of the size bytes is zero, and also when size is zero or negative.
    /// VCKSrvUpLoadFdr and VCKSrvFdrClearTest use it to spot an erased recorder header.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    public static unsafe bool memclrtst(void* buffer, int size)
    {
        for (int i = 0; i < size; ++i)
            if (((sbyte*)buffer)[i] != 0)
                return false;
        return true;
    }

    /// <summary>
    /// Runs VCKMotor, then sleeps 100 ms, until m_DoMotor turns false. The flag is read again after
    /// VCKMotor so that a stop does not wait out the sleep, and m_FinishEvent is set as the thread
    /// ends.
    /// </summary>
    public static unsafe void VCKMotorThread(void* state)
    {
        while (m_DoMotor)
        {
            VCKMotor();
            if (!m_DoMotor)
                break;
            Sleep(100u);
        }
        SetEvent(m_FinishEvent);
    }

    //---------------------------------------------------------------------------
    // funciones del vckservicios (AnlImagen)
    //---------------------------------------------------------------------------

    public static sbyte VckVarToDsfVar(sbyte var)
    {
        // Maps 0..3 to 1..4 and 4 to 6; every other value, negative ones included, gives 0.
        if (var == 0) return 1;
        if (var == 1) return 2;
        if (var == 2) return 3;
        if (var == 3) return 4;
        return var == 4 ? (sbyte)6 : (sbyte)0;
    }

    public static sbyte VckDirToDsfDir(sbyte dir)
    {
        // 0, 1 and 2 give the letters H, V and A; anything else gives 0, which VckFdrAnalisis
        // prints as the digit 0.
        if (dir == 0) return (sbyte)'H';
        if (dir == 1) return (sbyte)'V';
        return dir == 2 ? (sbyte)'A' : (sbyte)0;
    }


    /// <summary>
    /// Accepts a record only when all of these hold: f_Lpuntos is nonzero, f_MP_LM is 0 or 1, and
    /// the point count read unsigned is nonzero. Its samples, 3 bytes each starting at the offset
    /// in the low 24 bits of f_LHPunto, must also end within MaxSize, and f_VOffset must be finite.
    /// Example: offset 0x100 with 100 points ends at 256 + 300 = 556, inside a 0x4000 area.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    public static unsafe bool VckSrvAnlDescargar(strRegistroAnalisis* ra, uint MaxSize)
    {
        if (ra->f_Lpuntos == 0 || ra->f_MP_LM > 1 || (ushort)ra->f_NPuntos == 0)
            return false;
        return (uint)(ra->f_LHPunto & 0xFFFFFF) + 3u * (ushort)ra->f_NPuntos <= MaxSize
            && _finite(ra->f_VOffset) != 0;
    }

    /// <summary>
    /// Each job's result field is already set by the time its finish event is raised.
    /// </summary>
    public static void VCKSrvMotor()
    {
        if (m_VckSrvFunction == vfCommDL)
        {
            m_VckDLResultado = VCKSrvDownLoadFromFile();
            VCKService.RaiseOnDLFinish();
        }
        else if (m_VckSrvFunction == vfCommUL)
        {
            m_VckULResultado = VCKSrvUpLoadToFile();
            VCKService.RaiseOnULFinish();
        }
        else if (m_VckSrvFunction == vfCommULFdr)
        {
            m_VckULFdrResultado = VCKSrvUpLoadFdr();
            VCKService.RaiseOnULFdrFinish();
        }
    }


    /// <summary>
    /// SignalObjectAndWait sets the end event and starts waiting for the start event in one step.
    /// uint.MaxValue is INFINITE, and any return other than 0 (start event signaled) ends the
    /// thread.
    /// </summary>
    public static unsafe void VCKSrvMotorThread(void* state)
    {
        while (SignalObjectAndWait(m_VckSrvEndEvent, m_VckSrvStrEvent, uint.MaxValue, 0) == 0)
            VCKSrvMotor();
    }

    //---------------------------------------------------------------------------
    // Estado del servicio
    //---------------------------------------------------------------------------

    internal const int MAX_PATH = 260;

    // Mapa de memoria del VibraCHECK
    private const int VCK_IDENT_SIZE = 0x16;
    /// <summary>
    /// The areas lie end to end: ident at 0, route from 0x100 to 0x4000, analyses from 0x4000 to
    /// 0x8000, recorder from 0x8000 to 0x10000. Addresses travel as 24 bits in VckBloque.
    /// </summary>
    private const int VCK_RUTA = 0x0100;
    private const int VCK_RUTA_SIZE = 0x3F00;
    private const int VCK_ANL = 0x4000;
    private const int VCK_ANL_SIZE = 0x4000;
    private const int VCK_FDR = 0x8000;
    private const int VCK_FDR_SIZE = 0x8000;
    /// <summary>
    /// The largest transfer per request; VckBloque's stack buffers and VckMover's loop are both
    /// sized by it.
    /// </summary>
    private const int VCK_BLOQUE = 256;
    // Segundos de diferencia con el reloj del PC que se toleran antes de pedir la fecha
    private const int VCK_FECHA_TOLERANCIA = 600;

    /// <summary>
    /// The EResult values as ints, the type every job returns and the Resultado fields hold.
    /// </summary>
    private const int OK = (int)EResult.OK;
    private const int Cancel = (int)EResult.Cancel;
    private const int ComErr = (int)EResult.ComErr;
    private const int VersionErr = (int)EResult.VersionErr;
    private const int FileErr = (int)EResult.FileErr;
    private const int FileTypeErr = (int)EResult.FileTypeErr;
    private const int FdrEmpty = (int)EResult.FdrEmpty;

    internal static volatile int m_VckSrvFunction;
    internal static int m_VckDLResultado;
    internal static int m_VckULResultado;
    internal static int m_VckULFdrResultado;
    internal static unsafe void* m_FinishEvent;
    internal static unsafe void* m_VckSrvStrEvent;
    internal static unsafe void* m_VckSrvEndEvent;
    internal static volatile bool m_DoMotor;
    internal static volatile bool m_Conectado;
    // Reloj del VibraCHECK: segundos desde 2000-01-01 00:00 UTC
    internal static volatile int m_VckDate;
    /// <summary>
    /// Cancel requests, which VckMover reads through Cancelado between blocks, so a cancel takes
    /// effect at the next block rather than mid-request.
    /// </summary>
    internal static volatile bool m_VckDLCancel;
    internal static volatile bool m_VckULCancel;
    internal static volatile bool m_VckULFDRCancel;
    /// <summary>
    /// Route counts filled by VCKSrvUpLoadToFile: entries of kinds P, E and F, and how many of each
    /// are unmeasured.
    /// </summary>
    internal static int m_PntCant;
    internal static int m_PntNMed;
    internal static int m_EspCant;
    internal static int m_EspNMed;
    internal static int m_FdoCant;
    internal static int m_FdoNMed;
    /// <summary>
    /// The number of recorder files VCKSrvUpLoadFdr tries to write, and how many of those writes
    /// failed.
    /// </summary>
    internal static int m_UpLoadCount;
    internal static int m_UpLoadErrCount;
    // Corrección (segundos) que se suma a las fechas descargadas; la fija UpLoadFdrSetFecha
    internal static volatile int m_FechaCorreccion;
    // Archivo o carpeta del trabajo en curso
    internal static unsafe sbyte* m_VckFileName = (sbyte*)Reservar(MAX_PATH);
    // Una sola petición y su respuesta a la vez en el enlace
    internal static unsafe _RTL_CRITICAL_SECTION* m_Enlace = (_RTL_CRITICAL_SECTION*)Reservar(sizeof(_RTL_CRITICAL_SECTION));
    /// <summary>
    /// Device handle from FT_Open, used by VckTransaccion for every request; only VCKMotor sets it.
    /// </summary>
    private static unsafe void* m_Handle;
    /// <summary>
    /// Bytes moved so far by the running job and the total expected. Progreso reports nothing while
    /// m_Total is 0 or less.
    /// </summary>
    private static int m_Movidos;
    private static int m_Total;

    /// <summary>
    /// Zeroes the new memory by copying a fresh zero array into it, so m_VckFileName and m_Enlace
    /// start as all zero bytes. EnterCriticalSection still needs InitializeCriticalSection run on
    /// m_Enlace first.
    /// </summary>
    private static unsafe void* Reservar(int size)
    {
        IntPtr p = Marshal.AllocHGlobal(size);
        Marshal.Copy(new byte[size], 0, p, size);
        return p.ToPointer();
    }

    /// <summary>
    /// Whole seconds since 2000-01-01 00:00 UTC, truncated toward zero: 2000-01-02 00:00:30 UTC
    /// gives 86430. An int covers about 68 years on either side.
    /// </summary>
    internal static int VckSegundos(DateTime utc)
    {
        return (int)(utc - new DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds;
    }

    //---------------------------------------------------------------------------
    // Enlace con el VibraCHECK
    //---------------------------------------------------------------------------

    /// <summary>
    /// Sends one request and reads its reply of replySize bytes. Both end with the CheckSum of the
    /// bytes before it, big-endian; this sets the request's and checks the reply's.
    /// </summary>
    private static unsafe bool VckTransaccion(byte* request, int requestSize, byte* reply, int replySize)
    {
        // The sum covers every byte but the last two and is written into them, so callers leave
        // two spare bytes at the end. A 3-byte 'T' request gets 00 54.
        ushort sum = CheckSum(request, (uint)requestSize);
        request[requestSize - 2] = (byte)(sum >> 8);
        request[requestSize - 1] = (byte)sum;
        uint written = 0, read = 0;
        // The lock spans both write and read, so a clock poll from the polling thread cannot slip
        // between a job's request and its reply.
        EnterCriticalSection(m_Enlace);
        // A short write or read counts as failure; this includes a read cut off by the 1000 ms
        // timeout VCKMotor sets. The reply's sum is checked after the lock is released.
        bool ok = FT_Write(m_Handle, request, (uint)requestSize, &written) == 0 && written == requestSize
            && FT_Read(m_Handle, reply, (uint)replySize, &read) == 0 && read == replySize;
        LeaveCriticalSection(m_Enlace);
        return ok && CheckSum(reply, (uint)replySize) == (reply[replySize - 2] << 8 | reply[replySize - 1]);
    }

    /// <summary>Reads ('R') or writes ('W') at most one block of the device's memory.</summary>
    private static unsafe bool VckBloque(bool escribir, int addr, byte* buffer, int size)
    {
        // Request layout: command letter, 24-bit address, 16-bit length, data when writing, then
        // two sum bytes. size must not exceed VCK_BLOQUE, the room both stack buffers have.
        byte* request = stackalloc byte[8 + VCK_BLOQUE];
        byte* reply = stackalloc byte[2 + VCK_BLOQUE];
        request[0] = (byte)(escribir ? 'W' : 'R');
        request[1] = (byte)(addr >> 16);
        request[2] = (byte)(addr >> 8);
        request[3] = (byte)addr;
        request[4] = (byte)(size >> 8);
        request[5] = (byte)size;
        if (escribir)
        {
            Buffer.MemoryCopy(buffer, request + 6, VCK_BLOQUE, size);
            // A write is acknowledged by one status byte plus the sum, 0 meaning accepted; a
            // read's reply is the data followed by its sum.
            return VckTransaccion(request, 8 + size, reply, 3) && reply[0] == 0;
        }
        if (!VckTransaccion(request, 8, reply, size + 2))
            return false;
        Buffer.MemoryCopy(reply, buffer, size, size);
        return true;
    }

    /// <summary>
    /// Any job code other than download or upload, including the recorder job, answers with the
    /// recorder flag.
    /// </summary>
    private static bool Cancelado()
    {
        if (m_VckSrvFunction == vfCommDL) return m_VckDLCancel;
        if (m_VckSrvFunction == vfCommUL) return m_VckULCancel;
        return m_VckULFDRCancel;
    }

    private static void Progreso()
    {
        // Percentage of m_Total, computed in long so 100 * m_Movidos cannot overflow: 300 of 1200
        // bytes gives 25.
        if (m_Total <= 0) return;
        int value = (int)(100L * m_Movidos / m_Total);
        if (m_VckSrvFunction == vfCommDL) VCKService.RaiseOnDLProgress(value);
        else if (m_VckSrvFunction == vfCommUL) VCKService.RaiseOnULProgress(value);
        else VCKService.RaiseOnULFdrProgress(value);
    }

    /// <summary>
    /// Moves size bytes in blocks for the running job: Cancel when its flag is set between blocks,
    /// ComErr when the link fails, and progress after each block once m_Total is known.
    /// </summary>
    private static unsafe int VckMover(bool escribir, int addr, byte* buffer, int size)
    {
        // Splits the transfer into VCK_BLOQUE pieces: 600 bytes from 0x4000 go as 256 at 0x4000,
        // 256 at 0x4100 and 88 at 0x4200. Cancel is checked before every piece, the first
        // included. A failure stops the transfer with the earlier pieces already moved.
        for (int i = 0; i < size; i += VCK_BLOQUE)
        {
            if (Cancelado())
                return Cancel;
            int n = Math.Min(VCK_BLOQUE, size - i);
            if (!VckBloque(escribir, addr + i, buffer + i, n))
                return ComErr;
            m_Movidos += n;
            Progreso();
        }
        return OK;
    }

    /// <summary>
    /// The request is the letter T and its sum; the reply is four big-endian bytes of device
    /// seconds followed by the sum.
    /// </summary>
    private static unsafe bool VckFecha(int* segundos)
    {
        byte* request = stackalloc byte[3];
        byte* reply = stackalloc byte[6];
        request[0] = (byte)'T';
        if (!VckTransaccion(request, 3, reply, 6))
            return false;
        *segundos = reply[0] << 24 | reply[1] << 16 | reply[2] << 8 | reply[3];
        return true;
    }

    /// <summary>
    /// Sends S with four big-endian bytes of seconds (86400 goes as 00 01 51 80); the device's
    /// status byte must be 0.
    /// </summary>
    internal static unsafe bool VckFechaAjustar(int segundos)
    {
        byte* request = stackalloc byte[7];
        byte* reply = stackalloc byte[3];
        request[0] = (byte)'S';
        request[1] = (byte)(segundos >> 24);
        request[2] = (byte)(segundos >> 16);
        request[3] = (byte)(segundos >> 8);
        request[4] = (byte)segundos;
        return VckTransaccion(request, 7, reply, 3) && reply[0] == 0;
    }

    /// <summary>
    /// Connects when the device answers FT_Open, reading its ident and clock; while connected,
    /// reads the clock and disconnects when that fails.
    /// </summary>
    public static unsafe void VCKMotor()
    {
        // While connected, a clock read both refreshes m_VckDate and serves as the liveness check;
        // one failed read closes the handle and raises OnDisconnected.
        int fecha;
        if (m_Conectado)
        {
            if (VckFecha(&fecha))
            {
                m_VckDate = fecha;
                return;
            }
            FT_Close(m_Handle);
            m_Conectado = false;
            VCKService.RaiseOnDisconnected();
            return;
        }

        // Device 0 is the first ftd2xx device. A nonzero status means none is available yet, and
        // the next poll tries again.
        void* handle;
        if (FT_Open(0, &handle) != 0)
            return;
        // Stored before the first request, because VckTransaccion writes and reads through
        // m_Handle.
        m_Handle = handle;
        // 115200 baud and 8 data bits, with stop-bit and parity codes 0. The 1000 ms timeouts make
        // a silent device give a short read instead of blocking.
        FT_SetBaudRate(handle, 115200u);
        FT_SetDataCharacteristics(handle, 8, 0, 0);
        FT_SetTimeouts(handle, 1000u, 1000u);
        // Ident layout, 22 bytes: hardware name 0..7, its version 8, firmware name 9..16, its
        // version 17, serial number 18..21 big-endian. Names are NUL-padded and read with the
        // system ANSI code page. If the ident or the clock read fails, the handle is closed and
        // the device is not marked connected.
        byte* id = stackalloc byte[VCK_IDENT_SIZE];
        if (!VckBloque(false, 0, id, VCK_IDENT_SIZE) || !VckFecha(&fecha))
        {
            FT_Close(handle);
            return;
        }
        var ident = new Dalnolix.VibraCHECK.Entity.VckIdent();
        ident.SetHardwareName(new string((sbyte*)id, 0, 8).TrimEnd('\0'));
        ident.SetHardwareVersion(id[8]);
        ident.SetFirmwareName(new string((sbyte*)id, 9, 8).TrimEnd('\0'));
        ident.SetFirmwareVersion(id[17]);
        ident.SetSerialNumber(id[18] << 24 | id[19] << 16 | id[20] << 8 | id[21]);
        // m_Conectado is set only after the ident and clock have been stored.
        VCKService.m_Ident = ident;
        m_VckDate = fecha;
        m_Conectado = true;
        VCKService.RaiseOnConnected();
    }

    //---------------------------------------------------------------------------
    // Archivos
    //---------------------------------------------------------------------------

    /// <summary>Reads at most max bytes of the file; null when it cannot be opened or read.</summary>
    private static unsafe byte[] VckArchivoLeer(sbyte* nombre, int max)
    {
        // Allocates max bytes and shrinks the array to what fread returned. Bytes beyond max are
        // never read, and an empty file gives null just like a missing one.
        sbyte* modo = stackalloc sbyte[] { (sbyte)'r', (sbyte)'b', 0 };
        _iobuf* fp = fopen(nombre, modo);
        if (fp == null)
            return null;
        byte[] data = new byte[max];
        uint n;
        fixed (byte* p = data)
            n = fread(p, 1u, (uint)max, fp);
        fclose(fp);
        if (n == 0)
            return null;
        Array.Resize(ref data, (int)n);
        return data;
    }

    /// <summary>
    /// Mode wb creates or truncates the file. Success needs every byte written and fclose to return
    /// 0, which also covers errors that only appear at flush. An empty array writes nothing.
    /// </summary>
    private static unsafe bool VckArchivoEscribir(sbyte* nombre, byte[] data)
    {
        sbyte* modo = stackalloc sbyte[] { (sbyte)'w', (sbyte)'b', 0 };
        _iobuf* fp = fopen(nombre, modo);
        if (fp == null)
            return false;
        uint n;
        fixed (byte* p = data)
            n = data.Length == 0 ? 0 : fwrite(p, 1u, (uint)data.Length, fp);
        return fclose(fp) == 0 && n == data.Length;
    }

    /// <summary>Appends the data and its CheckSum, big-endian, as files and frames end.</summary>
    private static unsafe byte[] VckConSuma(MemoryStream data)
    {
        // Two zero placeholders go first, so CheckSum, which skips the last two bytes, sums
        // exactly the data; the placeholders then receive the sum.
        data.WriteByte(0);
        data.WriteByte(0);
        byte[] result = data.ToArray();
        fixed (byte* p = result)
        {
            ushort sum = CheckSum(p, (uint)result.Length);
            p[result.Length - 2] = (byte)(sum >> 8);
            p[result.Length - 1] = (byte)sum;
        }
        return result;
    }

    /// <summary>
    /// Appends raw memory byte by byte. For a record struct this gives its packed 33-byte layout in
    /// the file.
    /// </summary>
    private static unsafe void VckAgregar(MemoryStream data, byte* p, int size)
    {
        for (int i = 0; i < size; i++)
            data.WriteByte(p[i]);
    }

    //---------------------------------------------------------------------------
    // Trabajos del servicio
    //---------------------------------------------------------------------------

    /// <summary>
    /// Sends the VCR file named in m_VckFileName: its route entries to the route area, then zeros
    /// over the analysis area.
    /// </summary>
    public static unsafe int VCKSrvDownLoadFromFile()
    {
        // A VCR file holds V C R, version 1, 4-byte route entries up to and including one whose
        // first byte is 0, then the sum. Reading one byte past the largest valid size lets an
        // overlong file be detected and refused.
        byte[] vcr = VckArchivoLeer(m_VckFileName, 4 + VCK_RUTA_SIZE + 3);
        if (vcr == null)
            return FileErr;
        // Walks entries from offset 4 while a terminator and a sum still fit. Example: 18 bytes
        // with two entries and a terminator at 12 stop with fin 12, then fin becomes 16, so fin +
        // 2 matches n. Without a terminator, fin ends past n - 2 and the file is refused.
        int n = vcr.Length, fin = 4;
        while (fin + 6 <= n && vcr[fin] != 0)
            fin += 4;
        fin += 4;
        fixed (byte* p = vcr)
        {
            if (n < 10 || vcr[0] != 'V' || vcr[1] != 'C' || vcr[2] != 'R' || vcr[3] != 1 || fin + 2 != n
                || fin - 4 > VCK_RUTA_SIZE || CheckSum(p, (uint)n) != (vcr[n - 2] << 8 | vcr[n - 1]))
                return FileTypeErr;
            m_Movidos = 0;
            // The total covers the route bytes plus the zeroed analysis area, so progress runs
            // through both writes up to 100.
            m_Total = fin - 4 + VCK_ANL_SIZE;
            int result = VckMover(true, VCK_RUTA, p + 4, fin - 4);
            if (result != OK)
                return result;
        }
        // Clears the whole analysis area after the route is written. A cancel or failure here
        // leaves the new route in place with the analysis area only partly zeroed.
        fixed (byte* ceros = new byte[VCK_ANL_SIZE])
            return VckMover(true, VCK_ANL, ceros, VCK_ANL_SIZE);
    }

    /// <summary>
    /// Reads the device clock; when it is off the PC's by more than the tolerance, raises the
    /// job's FechayHoraError, whose handler sets the correction or cancels.
    /// </summary>
    private static unsafe int VckFechaCheck()
    {
        int fecha;
        // Reset first so a correction from an earlier job is not reapplied when the clock is
        // within tolerance.
        m_FechaCorreccion = 0;
        if (!VckFecha(&fecha))
            return ComErr;
        // Computed in long so the difference cannot overflow; a 600-second gap passes and 601
        // raises the event. Every job except the upload raises the recorder's event. The cancel
        // flag is read after the event returns.
        if (Math.Abs((long)fecha - VckSegundos(DateTime.UtcNow)) > VCK_FECHA_TOLERANCIA)
        {
            if (m_VckSrvFunction == vfCommUL)
                VCKService.RaiseOnULFechayHoraError();
            else
                VCKService.RaiseOnULFdrFechayHoraError();
            if (Cancelado())
                return Cancel;
        }
        return OK;
    }

    /// <summary>
    /// Reads the analysis record at addr into ra; with accepted, whether VckSrvAnlDescargar takes
    /// it within an area of areaSize bytes, and the bytes of its samples added to samples.
    /// </summary>
    private static unsafe int VckRegistro(int addr, int areaSize, strRegistroAnalisis* ra, ref bool accepted, ref int samples)
    {
        // accepted is written even on failure, as false. samples grows by 3 bytes per point, the
        // amount read later by the upload and VckFdrAnalisis.
        int result = VckMover(false, addr, (byte*)ra, sizeof(strRegistroAnalisis));
        accepted = result == OK && VckSrvAnlDescargar(ra, (uint)areaSize);
        if (accepted)
            samples += 3 * (ushort)ra->f_NPuntos;
        return result;
    }

    /// <summary>Downloads the route and its measured analyses into the VCD file in m_VckFileName.</summary>
    public static unsafe int VCKSrvUpLoadToFile()
    {
        // Counters are reset before the clock check, so a refused or failed job leaves them at 0.
        m_PntCant = m_PntNMed = m_EspCant = m_EspNMed = m_FdoCant = m_FdoNMed = 0;
        int result = VckFechaCheck();
        if (result != OK)
            return result;
        // m_Total stays 0 during the route scan, so Progreso reports nothing until the samples'
        // size is known.
        m_Movidos = 0;
        m_Total = 0;

        byte[] ruta = new byte[VCK_RUTA_SIZE];
        var registros = new List<strRegistroAnalisis>();
        int fin = -1, leidos = 0, samples = 0;
        strRegistroAnalisis ra;
        fixed (byte* p = ruta)
        {
            // The route ends at its first entry of kind 0.
            while (fin < 0 && leidos < VCK_RUTA_SIZE)
            {
                // Reads the route one block at a time until a block holds a kind-0 entry. A
                // terminator at offset 300 ends the scan after 512 bytes with fin 304, the
                // terminator included. With no terminator anywhere, fin becomes the full area
                // size.
                result = VckMover(false, VCK_RUTA + leidos, p + leidos, VCK_BLOQUE);
                if (result != OK)
                    return result;
                for (int i = leidos; fin < 0 && i < leidos + VCK_BLOQUE; i += 4)
                    if (p[i] == 0)
                        fin = i + 4;
                leidos += VCK_BLOQUE;
            }
            if (fin < 0)
                fin = VCK_RUTA_SIZE;

            for (int i = 0; i < fin; i += 4)
            {
                // Each entry is a kind byte followed by a 3-byte value.
                int valor = word2long((strU24*)(p + i + 1));
                // P entries are unmeasured at -0x800000 (80 00 00); E and F entries are unmeasured
                // at -1 (FF FF FF). P entries are only counted, while E and F values index
                // analysis records.
                bool medido = p[i] == 'P' ? valor != -0x800000 : valor != -1;
                if (p[i] == 'P')
                {
                    m_PntCant++;
                    if (!medido) m_PntNMed++;
                    continue;
                }
                if (p[i] == 'E')
                {
                    m_EspCant++;
                    if (!medido) m_EspNMed++;
                }
                else if (p[i] == 'F')
                {
                    m_FdoCant++;
                    if (!medido) m_FdoNMed++;
                }
                else
                    continue;
                // With 33-byte records, index 2 is read at 0x4000 + 66, and indexes up to 495 fit
                // in the 0x4000 area. Negative or larger indexes are skipped. An index named twice
                // is read and written twice.
                if (!medido || valor < 0 || (valor + 1) * sizeof(strRegistroAnalisis) > VCK_ANL_SIZE)
                    continue;
                bool accepted = false;
                result = VckRegistro(VCK_ANL + valor * sizeof(strRegistroAnalisis), VCK_ANL_SIZE, &ra, ref accepted, ref samples);
                if (result != OK)
                    return result;
                if (accepted)
                    registros.Add(ra);
            }
        }
        VCKService.RaiseOnULValoresFinish();

        // VCD layout: V C D, version 1, the route with its terminator, then for each accepted
        // record its 33 bytes followed by its samples, and the sum at the end.
        var vcd = new MemoryStream();
        vcd.Write(new byte[] { (byte)'V', (byte)'C', (byte)'D', 1 }, 0, 4);
        vcd.Write(ruta, 0, fin);
        // Progress continues from the bytes already moved, with the samples still to read added to
        // the total.
        m_Total = m_Movidos + samples;
        Progreso();
        for (int k = 0; k < registros.Count; k++)
        {
            VCKService.RaiseOnULAnalisisInit(k + 1, registros.Count);
            ra = registros[k];
            // Samples are read from the analysis area at the offset in the low 24 bits of
            // f_LHPunto; VckSrvAnlDescargar already checked that they fit.
            byte[] muestras = new byte[3 * (ushort)ra.f_NPuntos];
            fixed (byte* m = muestras)
                result = VckMover(false, VCK_ANL + (ra.f_LHPunto & 0xFFFFFF), m, muestras.Length);
            if (result != OK)
                return result;
            // The correction goes only into the saved copy; ra is a copy taken from the list.
            ra.f_Fecha += m_FechaCorreccion;
            VckAgregar(vcd, (byte*)&ra, sizeof(strRegistroAnalisis));
            vcd.Write(muestras, 0, muestras.Length);
        }
        // The whole file is built in memory and written only after every sample has arrived, so a
        // cancel or link failure writes nothing.
        return VckArchivoEscribir(m_VckFileName, VckConSuma(vcd)) ? OK : FileErr;
    }

    /// <summary>
    /// Adds m_FechaCorreccion, then formats local time with invariant culture: 86400 with no
    /// correction is 2000-01-02 00:00:00 UTC, printed in the PC's time zone.
    /// </summary>
    private static string VckFechaTexto(int segundos)
    {
        return new DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds((long)segundos + m_FechaCorreccion)
            .ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
    }

    /// <summary>Reads the samples of an accepted recorder analysis and appends it as text.</summary>
    private static unsafe int VckFdrAnalisis(strRegistroAnalisis* ra, StringBuilder texto)
    {
        // Recorder records keep their samples in the recorder area, so the offset is added to
        // VCK_FDR rather than VCK_ANL.
        int n = (ushort)ra->f_NPuntos;
        byte[] muestras = new byte[3 * n];
        fixed (byte* m = muestras)
        {
            int result = VckMover(false, VCK_FDR + (ra->f_LHPunto & 0xFFFFFF), m, muestras.Length);
            if (result != OK)
                return result;
            sbyte dir = VckDirToDsfDir(ra->f_Dir);
            // Header line: the mapped variable, the direction letter or 0, the corrected date,
            // ESPECTRO when f_MP_LM is 0 and FORMA otherwise, and the point count.
            texto.Append("VAR=").Append(VckVarToDsfVar(ra->f_Var))
                .Append(" DIR=").Append(dir != 0 ? ((char)dir).ToString() : "0")
                .Append(" FECHA=").Append(VckFechaTexto(ra->f_Fecha))
                .Append(" TIPO=").Append(ra->f_MP_LM == 0 ? "ESPECTRO" : "FORMA")
                .Append(" N=").Append(n).Append("\r\n");
            // One line per point: the signed 24-bit raw value times f_Escala plus f_VOffset. Raw
            // -2 with scale 0.5 and offset 1 prints 0.
            for (int i = 0; i < n; i++)
                texto.Append((word2long((strU24*)(m + 3 * i)) * ra->f_Escala + ra->f_VOffset)
                    .ToString(System.Globalization.CultureInfo.InvariantCulture)).Append("\r\n");
        }
        return OK;
    }

    /// <summary>
    /// Downloads the recorder into the folder in m_VckFileName, one text file an entry. The entries
    /// are read first, so that the samples' bytes are known for the progress, then each entry's
    /// samples are read and its file written.
    /// </summary>
    public static unsafe int VCKSrvUpLoadFdr()
    {
        // Counters are reset before the clock check, so a refused job reports 0 files.
        m_UpLoadCount = m_UpLoadErrCount = 0;
        int result = VckFechaCheck();
        if (result != OK)
            return result;
        m_Movidos = 0;
        m_Total = 0;

        // A two-byte buffer reused for the header (version, entry count) and later for each
        // entry's kind and count.
        byte* cabecera = stackalloc byte[2];
        result = VckMover(false, VCK_FDR, cabecera, 2);
        // An all-zero header means an erased recorder; the job ends with OK and writes no file.
        if (result != OK || memclrtst(cabecera, 2))
            return result;
        // Versions 0 and 1 are read; any higher version is refused.
        if (cabecera[0] > 1)
            return VersionErr;

        // Entries follow the header back to back from VCK_FDR + 2; there are at most 255, since
        // the count is one byte.
        int entradas = cabecera[1], addr = VCK_FDR + 2, samples = 0, analisis = 0;
        var tipos = new List<byte>();
        var cuerpos = new List<byte[]>();
        var aceptados = new List<bool[]>();
        for (int e = 0; e < entradas; e++)
        {
            result = VckMover(false, addr, cabecera, 1);
            if (result != OK)
                return result;
            byte tipo = cabecera[0];
            int cuenta = 1, largo = sizeof(strRegistroAnalisis);
            // T has a 2-byte big-endian count of 7-byte trend items, O has a 1-byte count of
            // records, and A is one record with no count. Example: T with count 3 takes 1 + 2 + 21
            // bytes. Any other kind ends the job with VersionErr.
            if (tipo == 'T' || tipo == 'O')
            {
                int size = tipo == 'T' ? 2 : 1;
                result = VckMover(false, addr + 1, cabecera, size);
                if (result != OK)
                    return result;
                cuenta = tipo == 'T' ? cabecera[0] << 8 | cabecera[1] : cabecera[0];
                largo = tipo == 'T' ? 7 : sizeof(strRegistroAnalisis);
                addr += size;
            }
            else if (tipo == 'A')
                analisis++;
            else
                return VersionErr;
            addr += 1;

            // A count of 0 gives an empty body and, later, no file.
            byte[] cuerpo = new byte[cuenta * largo];
            bool[] acepta = new bool[cuenta];
            fixed (byte* p = cuerpo)
            {
                // Trend items are read in one move. Records are read one by one so each can be
                // checked against the recorder area; a refused record stays in the body but is not
                // marked accepted.
                if (tipo == 'T')
                    result = VckMover(false, addr, p, cuerpo.Length);
                else
                    for (int i = 0; i < cuenta && result == OK; i++)
                        result = VckRegistro(addr + i * largo, VCK_FDR_SIZE, (strRegistroAnalisis*)(p + i * largo), ref acepta[i], ref samples);
            }
            if (result != OK)
                return result;
            addr += cuerpo.Length;
            tipos.Add(tipo);
            cuerpos.Add(cuerpo);
            aceptados.Add(acepta);
        }

        // The first pass's bytes plus every accepted record's samples make the total, so progress
        // in the second pass carries on from where the first left off.
        m_Total = m_Movidos + samples;
        Progreso();
        // The folder is read from m_VckFileName with the ANSI code page; nombre is rebuilt for
        // each file.
        string carpeta = new string(m_VckFileName);
        sbyte* nombre = stackalloc sbyte[MAX_PATH];
        int a = 0, o = 0;
        for (int e = 0; e < tipos.Count; e++)
        {
            var texto = new StringBuilder();
            string archivo;
            byte[] cuerpo = cuerpos[e];
            // Trend lines: corrected date, a semicolon, then the signed 24-bit value.
            if (tipos[e] == 'T')
            {
                VCKService.RaiseOnULFdrTendenciasInit();
                archivo = "TEND";
                fixed (byte* p = cuerpo)
                    for (int i = 0; i < cuerpo.Length; i += 7)
                        texto.Append(VckFechaTexto(p[i] << 24 | p[i + 1] << 16 | p[i + 2] << 8 | p[i + 3]))
                            .Append(';').Append(word2long((strU24*)(p + i + 4))).Append("\r\n");
            }
            else
            {
                if (tipos[e] == 'A')
                {
                    // A entries report their rank among all A entries; O entries report their own
                    // number and the record count of that entry.
                    VCKService.RaiseOnULFdrAnalisisInit(++a, analisis);
                    archivo = "ANL";
                }
                else
                {
                    VCKService.RaiseOnULFdrOdsInit(++o, aceptados[e].Length);
                    archivo = "ODS";
                }
                fixed (byte* p = cuerpo)
                    for (int i = 0; i < aceptados[e].Length && result == OK; i++)
                        if (aceptados[e][i])
                            result = VckFdrAnalisis((strRegistroAnalisis*)(p + i * sizeof(strRegistroAnalisis)), texto);
                if (result != OK)
                    return result;
            }
            // An entry with nothing to write (a refused analysis) gives no file.
            if (texto.Length == 0)
                continue;
            m_UpLoadCount++;
            // Names use the entry's 1-based position among all entries, so a trend as the third
            // entry becomes TEND003.DSF. The path is cut to MAX_PATH - 1 bytes.
            Stringcpy(nombre, Path.Combine(carpeta, archivo + (e + 1).ToString("D3") + ".DSF"), MAX_PATH - 1);
            // A failed write is only counted; the job continues and still ends with OK.
            if (!VckArchivoEscribir(nombre, Encoding.ASCII.GetBytes(texto.ToString())))
                m_UpLoadErrCount++;
        }
        return OK;
    }

    /// <summary>ComErr, FdrEmpty, or OK when the recorder holds entries.</summary>
    public static unsafe int VCKSrvFdrClearTest()
    {
        // Reads the header directly through VckBloque, so no cancel flag or progress is involved.
        byte* cabecera = stackalloc byte[2];
        if (!VckBloque(false, VCK_FDR, cabecera, 2))
            return ComErr;
        return memclrtst(cabecera, 2) ? FdrEmpty : OK;
    }

    /// <summary>Zeros over the recorder's version and count.</summary>
    public static unsafe int VCKSrvFdrErase()
    {
        // Only the two header bytes are zeroed and entry bytes stay in memory, but an all-zero
        // header makes VCKSrvUpLoadFdr and VCKSrvFdrClearTest treat the recorder as empty.
        byte* cabecera = stackalloc byte[2];
        cabecera[0] = cabecera[1] = 0;
        return VckBloque(true, VCK_FDR, cabecera, 2) ? OK : ComErr;
    }
}

//---------------------------------------------------------------------------
// Tipos nativos
//---------------------------------------------------------------------------

// Holds what InitializeCriticalSection sets up; the size of Windows' own.
[StructLayout(LayoutKind.Sequential, Size = 40)]
internal struct _RTL_CRITICAL_SECTION { }

/// <summary>
/// Stands for the C runtime FILE and is used only as the pointer fopen returns.
/// </summary>
internal struct _iobuf { }

/// <summary>
/// Only ever passed as null to CreateEventA.
/// </summary>
internal struct _SECURITY_ATTRIBUTES { }

// Three bytes, big-endian: read with Module.word2long.
[StructLayout(LayoutKind.Sequential, Size = 3)]
internal struct strU24 { }

// An analysis record as the device stores it.
[StructLayout(LayoutKind.Sequential, Pack = 1)]
internal struct strRegistroAnalisis
{
    /// <summary>
    /// Pack = 1 leaves no padding: 4+1+1+1+2+4+4+8+8 = 33 bytes, the stride used for records in
    /// both areas.
    /// </summary>
    public int f_Lpuntos;
    public byte f_MP_LM;
    public sbyte f_Var;
    public sbyte f_Dir;
    /// <summary>
    /// Signed in the struct but read as unsigned everywhere, so it allows up to 65535 points.
    /// </summary>
    public short f_NPuntos;
    /// <summary>
    /// Only its low 24 bits are used, as the samples' offset within their area.
    /// </summary>
    public int f_LHPunto;
    /// <summary>
    /// Device seconds since 2000; the upload adds m_FechaCorreccion to it.
    /// </summary>
    public int f_Fecha;
    public double f_VOffset;
    public double f_Escala;
}
