using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;

//---------------------------------------------------------------------------
// VCK functions  a usar como wrappers en el servicio
//---------------------------------------------------------------------------

internal partial class Module
{
    /// <summary>
    /// Selector values stored in m_VckSrvFunction; VCKSrvMotor and VCKSrvMotorThread dispatch on
    /// them, so each must stay distinct.
    /// </summary>
    private const int vfCommDL = 1;
    private const int vfCommUL = 2;
    private const int vfCommULFdr = 3;

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe sbyte* strncpy(sbyte* p0, sbyte* p1, uint p2);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_Read(void* p0, void* p1, uint p2, uint* p3);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_Write(void* p0, void* p1, uint p2, uint* p3);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void LeaveCriticalSection(_RTL_CRITICAL_SECTION* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void EnterCriticalSection(_RTL_CRITICAL_SECTION* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe tm* _gmtime64(long* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int fclose(_iobuf* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint fwrite(void* p0, uint p1, uint p2, _iobuf* p3);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe _iobuf* fopen(sbyte* p0, sbyte* p1);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe sbyte* strcat(sbyte* p0, sbyte* p1);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int _mkdir(sbyte* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int ReadFile(void* p0, void* p1, uint p2, uint* p3, _OVERLAPPED* p4);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint SetFilePointer(void* p0, int p1, int* p2, uint p3);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int CloseHandle(void* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int WriteFile(void* p0, void* p1, uint p2, uint* p3, _OVERLAPPED* p4);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* CreateFileA(sbyte* p0, uint p1, uint p2, _SECURITY_ATTRIBUTES* p3, uint p4, uint p5, void* p6);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern int _finite(double p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe long _time64(long* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int SetEvent(void* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint WaitForSingleObject(void* p0, uint p1);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int mktime(tm* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void __CxxUnregisterExceptionObject(void* p0, int p1);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int __CxxRegisterExceptionObject(void* p0, void* p1);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern int __CxxQueryExceptionSize();
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int __CxxDetectRethrow(void* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void Sleep(uint p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_SetUSBParameters(void* p0, uint p1, uint p2);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_SetLatencyTimer(void* p0, byte p1);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_SetTimeouts(void* p0, uint p1, uint p2);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_SetDataCharacteristics(void* p0, byte p1, byte p2, byte p3);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_Close(void* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_SetBaudRate(void* p0, uint p1);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint FT_Open(int p0, void** p1);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void delete(void* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* @new(uint p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int fseek(_iobuf* p0, int p1, int p2);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int strncmp(sbyte* p0, sbyte* p1, uint p2);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint fread(void* p0, uint p1, uint p2, _iobuf* p3);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int @remove(sbyte* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint SignalObjectAndWait(void* p0, void* p1, uint p2, int p3);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void InitializeCriticalSection(_RTL_CRITICAL_SECTION* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* CreateEventA(_SECURITY_ATTRIBUTES* p0, int p1, int p2, sbyte* p3);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int bp(void* p0, uint p1, void* p2);

    /// <summary>
    /// Sums every byte except the last two, which are presumably where the checksum itself lives.
    /// Addition wraps modulo 65536. A buffer of 2 bytes or fewer returns 0 without reading memory.
    /// </summary>
    public static unsafe ushort CheckSum(byte* buffer, uint size)
    {
        uint remaining;
        ushort result;
        ushort sum;

        if (size > 2)
        {
            // Example: size 6 sums bytes 0..3; bytes 4 and 5 are excluded.
            remaining = size - 2;
            sum = 0;
            do
            {
                sum = (ushort)(*buffer + sum);
                ++buffer;
                --remaining;
            }
            while (remaining > 0);
            result = sum;
        }
        else
        {
            result = 0;
        }
        return result;
    }


    /// <summary>
    /// Reads three bytes as a big-endian signed 24-bit value and sign-extends it to 32 bits.
    /// Example: FF FF FE gives 0x00FFFFFE, then the top byte is set, giving -2.
    /// </summary>
    public static unsafe int word2long(strU24* Src)
    {
        int result;

        result = (*(byte*)Src * 256 + *((byte*)Src + 1)) * 256 + *((byte*)Src + 2);
        // The first byte read as signed tells whether bit 23 is set; if it is, the upper 8 bits
        // are filled with ones to keep the value negative.
        if (*(sbyte*)Src < 0)
            result |= unchecked((int)0xFF000000);
        return result;
    }


    public static unsafe void CreateFinishEvent()
    {
        // Auto-reset event, initially non-signalled. VCKMotorThread sets it when its loop ends.
        m_FinishEvent = CreateEventA(null, 0, 0, null);
    }

    public static unsafe void CreateSrvStartEvent()
    {
        // Auto-reset and initially non-signalled, so the service worker blocks until a request
        // sets it.
        m_VckSrvStrEvent = CreateEventA(null, 0, 0, null);
    }

    public static unsafe void CreateSrvEndEvent()
    {
        // Created already signalled so that the worker's first SignalObjectAndWait starts from the
        // "idle" state.
        m_VckSrvEndEvent = CreateEventA(null, 0, 1, null);
    }


    /// <summary>
    /// Copies at most Len bytes. As with strncpy, Dest is not null-terminated when Scr is Len
    /// characters or longer. The temporary ANSI copy is freed after the copy.
    /// </summary>
    public static unsafe void Stringcpy(sbyte* Dest, string Scr, int Len)
    {
        string src = Scr;
        IntPtr ipsrc = Marshal.StringToHGlobalAnsi(src);
        sbyte* p_src = (sbyte*)ipsrc.ToPointer();
        strncpy(Dest, p_src, (uint)Len);
        Marshal.FreeHGlobal(ipsrc);
    }

    /// <summary>
    /// Returns true when all size bytes are zero, and also when size is zero or negative.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    public static unsafe bool memclrtst(void* buffer, int size)
    {
        bool result;
        int i;

        for (i = 0; i < size && *((sbyte*)buffer + i) == 0; ++i)
        {
        }
        result = true;
        if (i < size)
            result = false;
        return result;
    }

    /// <summary>
    /// Runs VCKMotor repeatedly, 100 ms apart, while m_DoMotor stays set. The flag is checked again
    /// before sleeping so a stop request skips the delay. m_FinishEvent is always signalled on
    /// exit.
    /// </summary>
    public static unsafe void VCKMotorThread(void* state)
    {
        if (m_DoMotor)
        {
            do
            {
                VCKMotor();
                if (!m_DoMotor)
                    break;
                Sleep(100u);
            }
            while (m_DoMotor);
        }
        SetEvent(m_FinishEvent);
    }

    //---------------------------------------------------------------------------
    // funciones del vckservicios (AnlImagen)
    //---------------------------------------------------------------------------

    public static sbyte VckVarToDsfVar(sbyte var)
    {
        if (var == 0) return 1;
        if (var == 1) return 2;
        if (var == 2) return 3;
        if (var == 3) return 4;
        return var == 4 ? (sbyte)6 : (sbyte)0;
    }

    /// <summary>
    /// Translates direction codes 0, 1 and 2 into the character codes of 'H', 'V' and 'A'. Any
    /// other value gives 0.
    /// </summary>
    public static sbyte VckDirToDsfDir(sbyte dir)
    {
        if (dir == 0) return 72;
        if (dir == 1) return 86;
        return dir == 2 ? (sbyte)65 : (sbyte)0;
    }


    /// <summary>
    /// Decides whether an analysis record can be downloaded. The record needs a nonzero f_Lpuntos,
    /// an f_MP_LM of 0 or 1, at least one point, and a finite f_VOffset, and its data must fit in
    /// MaxSize.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    public static unsafe bool VckSrvAnlDescargar(strRegistroAnalisis* ra, uint MaxSize)
    {
        bool result;
        int finite;

        if (ra->f_Lpuntos == 0)
            return false;

        switch (ra->f_MP_LM)
        {
            case 0:
            case 1:
                if ((ushort)ra->f_NPuntos == 0)
                {
                    result = false;
                }
                else
                {
                    // Only the low 24 bits of f_LHPunto count, and each point takes 3 bytes.
                    // Example: 0x000100 plus 3 * 100 points gives 556 bytes, compared against
                    // MaxSize.
                    if ((uint)(ra->f_LHPunto & 0xFFFFFF) + 3u * (ushort)ra->f_NPuntos > MaxSize)
                    {
                        result = false;
                    }
                    else
                    {
                        if (_finite(ra->f_VOffset) != 0)
                            finite = 1;
                        else
                            finite = 0;
                        result = finite != 0;
                    }
                }
                return result;
        }
        return false;
    }

    /// <summary>
    /// Runs the one operation selected by m_VckSrvFunction, stores its result and raises the
    /// matching finish event. A value outside the three selectors does nothing.
    /// </summary>
    public static void VCKSrvMotor()
    {
        if (m_VckSrvFunction == vfCommDL)
        {
            m_VckDLResultado = VCKSrvDownLoadFromFile();
            Dalnolix.VibraCHECK.Service.VCKService.RaiseOnDLFinish();
        }
        else if (m_VckSrvFunction == vfCommUL)
        {
            m_VckULResultado = VCKSrvUpLoadToFile();
            Dalnolix.VibraCHECK.Service.VCKService.RaiseOnULFinish();
        }
        else if (m_VckSrvFunction == vfCommULFdr)
        {
            m_VckULFdrResultado = VCKSrvUpLoadFdr();
            Dalnolix.VibraCHECK.Service.VCKService.RaiseOnULFdrFinish();
        }
    }


    /// <summary>
    /// Worker loop. Each pass atomically signals the end event and waits, with no timeout, for the
    /// start event. A return of 0 (WAIT_OBJECT_0) means a request arrived; any other result ends
    /// the thread. The end event is signalled again after every completed job, so a caller waiting
    /// on it knows the worker is idle.
    /// </summary>
    public static unsafe void VCKSrvMotorThread(void* state)
    {
        uint Result;
        Result = SignalObjectAndWait(m_VckSrvEndEvent, m_VckSrvStrEvent, uint.MaxValue, 0);
        if (Result == 0) { do
        {
            // The same dispatch as VCKSrvMotor. A change to either one needs to be made in both
            // places.
            if (m_VckSrvFunction == vfCommDL)
            {
                m_VckDLResultado = VCKSrvDownLoadFromFile();
                Dalnolix.VibraCHECK.Service.VCKService.RaiseOnDLFinish();
            }
            else if (m_VckSrvFunction == vfCommUL)
            {
                m_VckULResultado = VCKSrvUpLoadToFile();
                Dalnolix.VibraCHECK.Service.VCKService.RaiseOnULFinish();
            }
            else if (m_VckSrvFunction == vfCommULFdr)
            {
                m_VckULFdrResultado = VCKSrvUpLoadFdr();
                Dalnolix.VibraCHECK.Service.VCKService.RaiseOnULFdrFinish();
            }

        }
        while (SignalObjectAndWait(m_VckSrvEndEvent, m_VckSrvStrEvent, uint.MaxValue, 0) == 0);
        }
    }
}
