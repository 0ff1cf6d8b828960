/*
 * Declares the native functions and managed helper routines of a mixed native and managed Windows
 * program in one partial class, most of it Win32, GDI, GDI+, Winsock, C runtime and MFC entry
 * points. The helpers fall into four groups. Dialog handlers take a raw object pointer and reach
 * fields at fixed byte offsets. Buffer, string and image routines either keep a fixed inline
 * buffer or share one counted device context. Small text and file-name utilities do in-place
 * run-length compression, wildcard filling, and splitting or joining of drive, path, name and
 * extension. Start-up and shutdown code keeps a reference-counted monitor lock, growable
 * exit-callback lists stored as encoded pointers, a per-domain counter, and a GCHandle holding the
 * current load-failure message. HRESULT failures from these helpers go through ThrowHResult, which
 * raises either a memory exception or an OLE exception.
 */
#pragma warning disable 626

using b;
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;

internal unsafe partial class Module1
{
    /// <summary>
    /// Encoded pointer one slot past the last callback in the per-domain exit list.
    /// _initatexit_app_domain sets it equal to __onexitbegin_app_domain, so equal begin and end
    /// mean an empty list. Like the begin pointer, it only holds values that went through
    /// EncodePointer. FixedAddressValueType keeps this static at one address for its lifetime.
    /// </summary>
    [FixedAddressValueType]
    internal static delegate*<void>* __onexitend_app_domain;

    /// <summary>
    /// Raw form of a GCHandle. GetLockHandle turns any non-null value back into a handle with
    /// GCHandle.FromIntPtr. SetLockObject sets it to null before handing the new object to bpu.
    /// </summary>
    [FixedAddressValueType]
    internal static void* lockHandle;

    /// <summary>
    /// Number of outstanding InitializeLock calls. AddLockRef resets it to 0 whenever it has to
    /// create a fresh lock object, then increments it. RemoveLockRef calls bpw once it drops back
    /// to 0. Example: two InitializeLock calls leave 2, and only the second ReleaseLock reaches 0.
    /// </summary>
    [FixedAddressValueType]
    internal static int lockRefCount;

    /// <summary>
    /// Capacity of the per-domain exit list in 4-byte slots. It starts at 32, matching the 128-byte
    /// block that _initatexit_app_domain allocates. _atexit_helper raises it whenever it grows that
    /// block.
    /// </summary>
    [FixedAddressValueType]
    internal static uint __exit_list_size_app_domain;

    /// <summary>
    /// Encoded pointer to the first slot of the per-domain exit list. It is set from the 128-byte
    /// block allocated in _initatexit_app_domain and replaced whenever _atexit_helper moves the
    /// block.
    /// </summary>
    [FixedAddressValueType]
    internal static delegate*<void>* __onexitbegin_app_domain;

    /// <summary>
    /// Each Progress field in this class is set back to Progress.NotStarted by its matching Reset
    /// method.
    /// </summary>
    [FixedAddressValueType]
    internal static Progress initializedVtables;

    /// <summary>
    /// Guard flag for DomainUnload. Interlocked.Exchange swaps it to 1, and only the caller that
    /// saw 0 does the unload work. A second unload event is therefore a no-op until
    /// ResetUninitialized clears the flag.
    /// </summary>
    [FixedAddressValueType]
    internal static int uninitialized;

    [FixedAddressValueType]
    internal static Progress initializedNative;

    /// <summary>
    /// DomainUnload does nothing while this is 0; ResetInitialized returns it to 0.
    /// </summary>
    [FixedAddressValueType]
    internal static int initialized;

    [FixedAddressValueType]
    internal static Progress initializedPerProcess;

    [FixedAddressValueType]
    internal static bool isDefaultDomain;

    [FixedAddressValueType]
    internal static Progress initializedPerAppDomain;

    /// <summary>
    /// Reverses EncodePointer. _atexit_helper decodes both ends of an exit list before doing
    /// pointer arithmetic on them, because the stored fields hold only encoded values.
    /// </summary>
    [DllImport("KERNEL32.dll", EntryPoint = "DecodePointer")]
    [SecurityCritical]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void* DecodePointer(void* _Ptr);

    /// <summary>
    /// Applied to every pointer written to the exit-list begin and end fields, both at setup and
    /// after each append. Those fields are therefore meaningful only after DecodePointer.
    /// </summary>
    [DllImport("KERNEL32.dll", EntryPoint = "EncodePointer")]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [SuppressUnmanagedCodeSecurity]
    [SecurityCritical]
    public static extern void* EncodePointer(void* _Ptr);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    [STAThread]
    internal static extern uint _WinMainCRTStartup();

    /// <summary>
    /// Returns 0 on failure. InitGdiPlusConstruct then reads GetLastError and records the error as
    /// an HRESULT instead of throwing.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int InitializeCriticalSectionAndSpinCount(_RTL_CRITICAL_SECTION* p0, uint p1, uint p2);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void AtlComModuleInit(ATL.CAtlComModule* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringAssign(ATL.ak* p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringAssign(ATL.ak* p0, ATL.ak* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void StringDestruct(ATL.ak* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringConstruct(ATL.ak* p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringConstruct(ATL.ak* p0, ATL.ak* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringConstruct(ATL.ak* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int StringGetLength(ATL.al* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern sbyte* StringGetText(ATL.al* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int StringCompare(ATL.ak* p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.IAtlStringMgr* StringGetManager(ATL.ak* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringConstruct(ATL.ak* p0, ATL.IAtlStringMgr* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void StringConcatenate(ATL.al* p0, sbyte* p1, int p2, sbyte* p3, int p4);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint GetPrivateProfileStringA(sbyte* p0, sbyte* p1, sbyte* p2, sbyte* p3, uint p4, sbyte* p5);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void DeleteCriticalSection(_RTL_CRITICAL_SECTION* p0);

    /// <summary>
    /// Heap release for buffers obtained from calloc or _recalloc. FreeHeapBuffer,
    /// AllocateHeapBuffer and WideStringDestructor call it only when the pointer differs from the
    /// inline buffer. The inline buffer lives inside the owning object and was never allocated on
    /// the heap.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void free(void* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* LocalFree(void* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int WritePrivateProfileStringA(sbyte* p0, sbyte* p1, sbyte* p2, sbyte* p3);

    /// <summary>
    /// Target of ThrowHResult for the HRESULT that AllocateHeapBuffer raises when an allocation
    /// returns null.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void AfxThrowMemoryException();

    /// <summary>
    /// ThrowHResult passes every other HRESULT here, including the values ThrowLastError builds
    /// from GetLastError.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void AfxThrowOleException(int p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void AfxThrowInvalidArgException();

    /// <summary>
    /// Read right after the failing call, before any other call can replace the thread's error
    /// code. ThrowLastError, InitGdiPlusConstruct and WideStringConstruct all depend on that order.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint GetLastError();

    /// <summary>
    /// Sized release used by PrintersOnInitDialog. The size passed there is 1235191, the same
    /// number of bytes requested from OperatorNew.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void delete(void* p0, uint p1);

    /// <summary>
    /// Unsized release, reached through OperatorDelete.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void delete(void* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int DeleteDC(HDC__* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint GetPrivateProfileSectionA(sbyte* p0, sbyte* p1, uint p2, sbyte* p3);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void StringListInit(CStringList* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern __POSITION* StringListInsertAfter(CStringList* p0, __POSITION* p1, ATL.ak* p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void GdiplusShutdown(uint p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void LeaveCriticalSection(_RTL_CRITICAL_SECTION* p0);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _com_issue_error(int p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void EnterCriticalSection(_RTL_CRITICAL_SECTION* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint GetPrivateProfileSectionNamesA(sbyte* p0, uint p1, sbyte* p2);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void DeleteSized(void* p0, uint p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringLeft(ATL.ak* p0, ATL.ak* p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringRight(ATL.ak* p0, ATL.ak* p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringMid(ATL.ak* p0, ATL.ak* p1, int p2, int p3);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringMid(ATL.ak* p0, ATL.ak* p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringTrim(ATL.ak* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int StringFind(ATL.ak* p0, sbyte* p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringAppend(ATL.ak* p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringAppend(ATL.ak* p0, ATL.al* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringAssign(ATL.ak* p0, char* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int StringToInt(sbyte* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void StringEmpty(ATL.al* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.al* SimpleStringConstruct(ATL.al* p0, ATL.IAtlStringMgr* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern CFile* FileConstruct(CFile* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int FileOpen(CFile* p0, sbyte* p1, uint p2, CFileException* p3);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint FileRead(CFile* p0, void* p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void FileClose(CFile* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void FileDestruct(CFile* p0);

    /// <summary>
    /// AllocateAligned calls this when OperatorNew hands back 0, before any alignment arithmetic is
    /// done on that zero value.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _invalid_parameter_noinfo_noreturn();

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int SystemTimeToVariantTime(_SYSTEMTIME* p0, double* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* LoadImageA(HINSTANCE__* p0, sbyte* p1, uint p2, int p3, int p4, uint p5);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int DispatchMessageA(tagMSG* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int GetWindowRect(HWND__* p0, tagRECT* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int CreateDirectoryA(sbyte* p0, _SECURITY_ATTRIBUTES* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int IsWindowVisible(HWND__* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint SetThreadExecutionState(uint p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern AFX_MODULE_STATE* AfxGetModuleState();

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int PostMessageA(HWND__* p0, uint p1, uint p2, int p3);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void TabCtrlDestruct(CTabCtrl* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int __CxxQueryExceptionSize();

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int GetSystemMetrics(int p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern long _time64(long* p0);

    /// <summary>
    /// Takes and returns a one-byte bool. JmsDlgOnClose calls it with false and lets default close
    /// handling run only when it returns true.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static extern bool EDBStop([MarshalAs(UnmanagedType.U1)] bool p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* NewArray(uint p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int DrawIcon(HDC__* p0, int p1, int p2, HICON__* p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void GetLocalTime(_SYSTEMTIME* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int __CxxDetectRethrow(void* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern HINSTANCE__* AfxFindResourceHandle(sbyte* p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void __CxxUnregisterExceptionObject(void* p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int CloseHandle(void* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int TerminateThread(void* p0, uint p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void DDX_Control(CDataExchange* p0, int p1, CWnd* p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint GetFileAttributesA(sbyte* p0);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern CDataBaseDlg* DataBaseDlgConstruct(CDataBaseDlg* p0, CWnd* p1);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void DataBaseDlgDestruct(CDataBaseDlg* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int CopyFileA(sbyte* p0, sbyte* p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern CPaintDC* PaintDCConstruct(CPaintDC* p0, CWnd* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void PaintDCDestruct(CPaintDC* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void Sleep(uint p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int _unlink(sbyte* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern HINSTANCE__* ShellExecuteA(HWND__* p0, sbyte* p1, sbyte* p2, sbyte* p3, sbyte* p4, int p5);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int TranslateMessage(tagMSG* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int FindClose(void* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern HICON__* LoadIconW(HINSTANCE__* p0, char* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.IAtlStringMgr* AfxGetStringManager();

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int SendMessageA(HWND__* p0, uint p1, uint p2, int p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void DDV_MaxChars(CDataExchange* p0, ATL.ak* p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern CFileFind* FileFindConstruct(CFileFind* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void FileFindDestruct(CFileFind* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* FileFindGetFilePath(CFileFind* p0, ATL.ak* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int FileFindGetLastWriteTime(CFileFind* p0, _FILETIME* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void FileFindClose(CFileFind* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int FileFindFindFile(CFileFind* p0, sbyte* p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int FileFindFindNextFile(CFileFind* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern CRuntimeClass* DialogGetThisClass();

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern CDialog* DialogConstruct(CDialog* p0, uint p1, CWnd* p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int DialogCreate(CDialog* p0, sbyte* p1, CWnd* p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int DialogDoModal(CDialog* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int DialogOnInitDialog(CDialog* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void DialogOnOK(CDialog* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void DialogOnCancel(CDialog* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern CWnd* WndGetParent(CWnd* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void WndSetWindowText(CWnd* p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int WndSetWindowPos(CWnd* p0, CWnd* p1, int p2, int p3, int p4, int p5, uint p6);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int WndShowWindow(CWnd* p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int WndOnWndMsg(CWnd* p0, uint p1, uint p2, int p3, int* p4);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int WndDefault(CWnd* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void WndOnNcDestroy(CWnd* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void WndOnDestroy(CWnd* p0);

    /// <summary>
    /// Raw allocation used by AllocateAligned and PrintersOnInitDialog; both callers test its
    /// result against 0 or null.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* OperatorNew(uint p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int _localtime64_s(tm* p0, long* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int VariantTimeToSystemTime(double p0, _SYSTEMTIME* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int GetClientRect(HWND__* p0, tagRECT* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int SetFileTime(void* p0, _FILETIME* p1, _FILETIME* p2, _FILETIME* p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int PeekMessageA(tagMSG* p0, HWND__* p1, uint p2, uint p3, uint p4);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern CUtilitysDlg* UtilitysDlgConstruct(CUtilitysDlg* p0, CWnd* p1);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void UtilitysDlgDestruct(CUtilitysDlg* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int __CxxRegisterExceptionObject(void* p0, void* p1);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void LogAdd(int p0, int p1, sbyte* p2, ATL.ak* p3);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void LogAdd(int p0, int p1, ATL.ak* p2, ATL.ak* p3);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void LogAdd(int p0, int p1, ATL.ak* p2);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void LogAdd(int p0, int p1, sbyte* p2, int p3);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void LogAdd(int p0, int p1, sbyte* p2, sbyte* p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void DDX_Text(CDataExchange* p0, int p1, ATL.ak* p2);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void LogSpec(sbyte* p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern HWND__* FindWindowA(sbyte* p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* FindFirstFileA(sbyte* p0, _WIN32_FIND_DATAA* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int MoveFileA(sbyte* p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int UpdateWindow(HWND__* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int IsIconic(HWND__* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int StringRemoveChar(ATL.ak* p0, sbyte p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int StringCompareNoCase(ATL.ak* p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int StringFindOneOf(ATL.ak* p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringAppend(ATL.ak* p0, byte p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void StringTruncate(ATL.al* p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern sbyte* StringGetBufferSetLength(ATL.al* p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern sbyte StringGetAt(ATL.al* p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void StringReleaseBuffer(ATL.al* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void StringAppendChar(ATL.al* p0, sbyte p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void FileWrite(CFile* p0, void* p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* malloc(uint p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int GdiObjectAttach(CGdiObject* p0, void* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int GdiObjectDeleteObject(CGdiObject* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int DocumentPropertiesA(HWND__* p0, void* p1, sbyte* p2, _devicemodeA* p3, _devicemodeA* p4, uint p5);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern HFONT__* CreateFontA(int p0, int p1, int p2, int p3, int p4, uint p5, uint p6, uint p7, uint p8, uint p9, uint p10, uint p11, uint p12, sbyte* p13);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* SelectObject(HDC__* p0, void* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int StartPage(HDC__* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern HBITMAP__* CreateDIBSection(HDC__* p0, tagBITMAPINFO* p1, uint p2, void** p3, void* p4, uint p5);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int GetTextExtentPoint32A(HDC__* p0, sbyte* p1, int p2, tagSIZE* p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint GetDIBColorTable(HDC__* p0, uint p1, uint p2, tagRGBQUAD* p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint SetDIBColorTable(HDC__* p0, uint p1, uint p2, tagRGBQUAD* p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern HDC__* CreateCompatibleDC(HDC__* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int atol(sbyte* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int OpenPrinterA(sbyte* p0, void** p1, _PRINTER_DEFAULTSA* p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int StretchBlt(HDC__* p0, int p1, int p2, int p3, int p4, HDC__* p5, int p6, int p7, int p8, int p9, uint p10);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint StartDocPrinterA(void* p0, uint p1, byte* p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int AfxMessageBox(sbyte* p0, uint p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int strtol(sbyte* p0, sbyte** p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int EndDoc(HDC__* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int TransparentBlt(HDC__* p0, int p1, int p2, int p3, int p4, HDC__* p5, int p6, int p7, int p8, int p9, uint p10);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int EndPagePrinter(void* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int DCAttach(CDC* p0, HDC__* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern HDC__* DCDetach(CDC* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern CDC* DCConstruct(CDC* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern CBrush* DCSelectObject(CDC* p0, CBrush* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern CPen* DCSelectObject(CDC* p0, CPen* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int DCSetBkMode(CDC* p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int DCSetMapMode(CDC* p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int DCStartDoc(CDC* p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void DCDestruct(CDC* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern CGdiObject* GdiObjectFromHandle(HDC__* p0, void* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int* _errno();

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int EndDocPrinter(void* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int GetUserNameA(sbyte* p0, uint* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int _memicmp(void* p0, void* p1, uint p2);

    /// <summary>
    /// WideStringConstruct uses two forms. With an output buffer and its size, it converts. With a
    /// null buffer and size 0, it reports how many wide characters the conversion needs.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int MultiByteToWideChar(uint p0, uint p1, sbyte* p2, int p3, char* p4, int p5);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int GetDeviceCaps(HDC__* p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _invalid_parameter_noinfo();

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int GetTextFaceA(HDC__* p0, int p1, sbyte* p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int StartPagePrinter(void* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint strtoul(sbyte* p0, sbyte** p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdiplusStartup(uint* p0, Gdiplus.GdiplusStartupInput* p1, Gdiplus.GdiplusStartupOutput* p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipGetImageHeight(Gdiplus.GpImage* p0, uint* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipGetImagePaletteSize(Gdiplus.GpImage* p0, int* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipCloneImage(Gdiplus.GpImage* p0, Gdiplus.GpImage** p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipBitmapUnlockBits(Gdiplus.GpBitmap* p0, Gdiplus.BitmapData* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* GdipAlloc(uint p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipDisposeImage(Gdiplus.GpImage* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipGetImagePixelFormat(Gdiplus.GpImage* p0, int* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void GdipFree(void* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipBitmapLockBits(Gdiplus.GpBitmap* p0, Gdiplus.Rect* p1, uint p2, int p3, Gdiplus.BitmapData* p4);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipCreateBitmapFromFileICM(char* p0, Gdiplus.GpBitmap** p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipGetImageGraphicsContext(Gdiplus.GpImage* p0, Gdiplus.GpGraphics** p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipDeleteGraphics(Gdiplus.GpGraphics* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipGetImagePalette(Gdiplus.GpImage* p0, Gdiplus.ColorPalette* p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipGetImageWidth(Gdiplus.GpImage* p0, uint* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipCreateBitmapFromFile(char* p0, Gdiplus.GpBitmap** p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipCreateBitmapFromScan0(int p0, int p1, int p2, int p3, byte* p4, Gdiplus.GpBitmap** p5);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern Gdiplus.Status GdipDrawImageI(Gdiplus.GpGraphics* p0, Gdiplus.GpImage* p1, int p2, int p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern HPEN__* CreatePen(int p0, int p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int Rectangle(HDC__* p0, int p1, int p2, int p3, int p4);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void DeleteArray(sbyte* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int ClosePrinter(void* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int WritePrinter(void* p0, void* p1, uint p2, uint* p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int GetDefaultPrinterA(sbyte* p0, uint* p1);

    /// <summary>
    /// Resizes a heap block given an element count and an element size. AllocateHeapBuffer passes 2
    /// as the size of each wide character.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* _recalloc(void* p0, uint p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int DeleteObject(void* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern HBRUSH__* CreateSolidBrush(uint p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern HDC__* CreateDCA(sbyte* p0, sbyte* p1, sbyte* p2, _devicemodeA* p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int GetTextMetricsA(HDC__* p0, tagTEXTMETRICA* p1);

    /// <summary>
    /// Overlap-safe copy that takes the destination first; movmem wraps it with the source first.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* memmove(void* p0, void* p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern HBITMAP__* CreateBitmap(int p0, int p1, uint p2, uint p3, void* p4);

    /// <summary>
    /// Zero-filling allocation by count and element size. AllocateHeapBuffer uses it when moving
    /// from the inline buffer to the heap.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* calloc(uint p0, uint p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern sbyte* setlocale(int p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int AlphaBlend(HDC__* p0, int p1, int p2, int p3, int p4, HDC__* p5, int p6, int p7, int p8, int p9, _BLENDFUNCTION p10);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int GetObjectA(void* p0, int p1, void* p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int EndPage(HDC__* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int _resetstkoflw();

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void ListBoxDestruct(CListBox* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringMakeUpper(ATL.ak* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* StringAssign(ATL.ak* p0, sbyte p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static extern bool StringIsEmpty(ATL.al* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern sbyte StringCharAt(ATL.al* p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* CreateEventA(_SECURITY_ATTRIBUTES* p0, int p1, int p2, sbyte* p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int SetEvent(void* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint WaitForSingleObject(void* p0, uint p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* FileFindGetFileName(CFileFind* p0, ATL.ak* p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ATL.ak* FileFindGetFileTitle(CFileFind* p0, ATL.ak* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _ftime64(__timeb64* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int FreeLibrary(HINSTANCE__* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern HINSTANCE__* LoadLibraryA(sbyte* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void WndCloseWindow(CWnd* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int StringFind(ATL.ak* p0, sbyte p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int StringReplace(ATL.ak* p0, sbyte* p1, sbyte* p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void StringSetAt(ATL.al* p0, int p1, sbyte p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int rename(sbyte* p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* LocalAlloc(uint p0, uint p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int FileFindGetLastWriteTime(CFileFind* p0, ATL.CTime* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void InitializeCriticalSection(_RTL_CRITICAL_SECTION* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* LocalHandle(void* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int DeviceCapabilitiesA(sbyte* p0, sbyte* p1, ushort p2, sbyte* p3, _devicemodeA* p4);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int EnumPrintersA(uint p0, sbyte* p1, uint p2, byte* p3, uint p4, uint* p5, uint* p6);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int FileTimeToDosDateTime(_FILETIME* p0, ushort* p1, ushort* p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int WSACleanup();

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int GetFileTime(void* p0, _FILETIME* p1, _FILETIME* p2, _FILETIME* p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint _lwrite(int p0, sbyte* p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint accept(uint p0, sockaddr* p1, int* p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int _lcreat(sbyte* p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint GetTickCount();

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int bind(uint p0, sockaddr* p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int closesocket(uint p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int DosDateTimeToFileTime(ushort p0, ushort p1, _FILETIME* p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern hostent* gethostbyname(sbyte* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int select(int p0, fd_set* p1, fd_set* p2, fd_set* p3, timeval* p4);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int _lclose(int p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int listen(uint p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint _lread(int p0, void* p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int _strcmpi(sbyte* p0, sbyte* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int SetFileAttributesA(sbyte* p0, uint p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int _flushall();

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int WSAStartup(ushort p0, WSAData* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int getpeername(uint p0, sockaddr* p1, int* p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint GetTimeZoneInformation(_TIME_ZONE_INFORMATION* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int _llseek(int p0, int p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int _lopen(sbyte* p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int send(uint p0, sbyte* p1, int p2, int p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern uint socket(int p0, int p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern sbyte* inet_ntoa(in_addr p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int gethostname(sbyte* p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int remove(sbyte* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void perror(sbyte* p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int FindNextFileA(void* p0, _WIN32_FIND_DATAA* p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int recv(uint p0, sbyte* p1, int p2, int p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern _iobuf* __acrt_iob_func(uint p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern ushort htons(ushort p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int ioctlsocket(uint p0, int p1, uint* p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _Init_thread_wait(uint p0);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _Init_thread_notify();

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _Init_thread_unlock();

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _Init_thread_lock();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void terminate();

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void* _getFiberPtrId();

    /// <summary>
    /// UninitializeNative runs this only while bdc is set, then clears bdc, so that path cannot run
    /// it twice.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _cexit();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true, EntryPoint = "")]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void abort();

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void __security_init_cookie();

    /// <summary>
    /// Turns an HRESULT into an MFC exception. It does not test whether hr is a failure code;
    /// whatever value arrives is handed to a throw call.
    /// </summary>
    internal static void ThrowHResult(int hr)
    {
        // This exact value is the one AllocateHeapBuffer raises when calloc or _recalloc returns
        // null. Allocation failures therefore surface as memory exceptions rather than OLE ones.
        if (hr == -2147024882)
        {
            AfxThrowMemoryException();
        }
        AfxThrowOleException(hr);
    }

    internal static void ObjectDestructor(CObject* self)
    {
    }

    /// <summary>
    /// Unsized counterpart to the sized delete that PrintersOnInitDialog uses.
    /// </summary>
    internal static void OperatorDelete(void* p)
    {
        delete(p);
    }

    /// <summary>
    /// Passes the address of the static function bfc to _atexit_m and discards the int result.
    /// </summary>
    internal static void RegisterAtExit()
    {
        _atexit_m(&bfc);
    }

    /// <summary>
    /// Prepares the GDI+ start-up guard in place, treating the object as a raw layout: start-up
    /// token at offset 0, critical section at 4, reference count at 28, stored error at 32. The
    /// three ints are zeroed first, so the object reads as not started, no users, no error even if
    /// the critical section fails to initialise. In that case the error is stored rather than
    /// thrown, and self is still returned.
    /// </summary>
    internal static ATL.CImage.CInitGDIPlus* InitGdiPlusConstruct(ATL.CImage.CInitGDIPlus* self)
    {
        *(int*)self = 0;
        *(int*)((nint)self + 28) = 0;
        *(int*)((nint)self + 32) = 0;
        if (0 == InitializeCriticalSectionAndSpinCount((_RTL_CRITICAL_SECTION*)((nint)self + 4), 0U, 0U))
        {
            // Converts the Win32 code to an HRESULT. Values that are 0 or negative when read as
            // int are kept as they are. Positive values keep their low 16 bits and gain
            // 0x80070000. Example: error 8 becomes 0x80070008.
            var error = GetLastError();
            *(int*)((nint)self + 32) = (int)error <= 0 ? (int)error : (int)(error & 65535U) | -2147024896;
        }
        return self;
    }

    /// <summary>
    /// Ends GDI+ for this guard under its critical section. InitGdiPlusDecreaseRef calls it while
    /// already holding the same section. A Windows critical section can be re-entered by the thread
    /// that owns it, so the nested EnterCriticalSection does not block.
    /// </summary>
    internal static void InitGdiPlusReleaseGdiPlus(ATL.CImage.CInitGDIPlus* self)
    {
        var section = (_RTL_CRITICAL_SECTION*)((nint)self + 4);
        EnterCriticalSection(section);
        // A token of 0 means GDI+ was never started or has already been shut down, so
        // GdiplusShutdown is skipped. The token is reset to 0 afterwards, so a repeated call
        // cannot shut down twice.
        var token = (uint)*(int*)self;
        if (0U != token)
        {
            GdiplusShutdown(token);
        }
        *(int*)self = 0;
        LeaveCriticalSection(section);
    }

    /// <summary>
    /// CreateDirectory, CopyFile and MoveFile pass their arguments unchanged to the ANSI variants.
    /// They return those variants' int, which is nonzero on success, without checking or converting
    /// it.
    /// </summary>
    internal static int CreateDirectory(sbyte* lpPathName, _SECURITY_ATTRIBUTES* lpSecurityAttributes)
    {
        return CreateDirectoryA(lpPathName, lpSecurityAttributes);
    }

    internal static int CopyFile(sbyte* lpExistingFileName, sbyte* lpNewFileName, int bFailIfExists)
    {
        return CopyFileA(lpExistingFileName, lpNewFileName, bFailIfExists);
    }

    internal static int MoveFile(sbyte* lpExistingFileName, sbyte* lpNewFileName)
    {
        return MoveFileA(lpExistingFileName, lpNewFileName);
    }

    /// <summary>
    /// Binds dialog control ID 1000 to the window object embedded at offset 3978. The framework
    /// attaches that control to the object during data exchange.
    /// </summary>
    internal static void JmsDlgDoDataExchange(CJMSDlg* self, CDataExchange* pDX)
    {
        DDX_Control(pDX, 1000, (CWnd*)((nint)self + 3978));
    }

    /// <summary>
    /// Returns the map from bgj(); self is not read.
    /// </summary>
    internal static AFX_MSGMAP* JmsDlgGetMessageMap(CJMSDlg* self)
    {
        return bgj();
    }

    /// <summary>
    /// Returns the icon handle already stored at offset 3974. Nothing is loaded here, so a null
    /// field yields null.
    /// </summary>
    internal static HICON__* JmsDlgOnQueryDragIcon(CJMSDlg* self)
    {
        return *(HICON__**)((nint)self + 3974);
    }

    /// <summary>
    /// With the flag at 848 clear, tab 0 is always chosen. Otherwise the tab control at 4010 is
    /// asked for its current selection with message 4875, which is TCM_GETCURSEL.
    /// </summary>
    internal static void JmsDlgOnTabNotify(CJMSDlg* self, tagNMHDR* pNMHDR, int* pResult)
    {
        if (0 == *(byte*)((nint)self + 848))
        {
            bgp(self, 0);
        }
        else
        {
            bgp(self, SendMessageA(*(HWND__**)((nint)self + 4010), 4875U, 0U, 0));
        }
    }

    /// <summary>
    /// Ignores bShow and nStatus and lets WndDefault give the message its default handling.
    /// </summary>
    internal static void JmsDlgOnShowWindow(CJMSDlg* self, int bShow, uint nStatus)
    {
        WndDefault((CWnd*)self);
    }

    /// <summary>
    /// Hides the dialog instead of resizing it when three things hold: the size type is 1 or 2, the
    /// flag byte at 4110 is set, and the window whose handle is at offset 32 is visible. Every
    /// other case, including a hidden window or a clear flag, falls through to WndDefault.
    /// </summary>
    internal static void JmsDlgOnSize(CJMSDlg* self, uint nType, int cx, int cy)
    {
        if (1U == nType || 2U == nType)
        {
            if (0 != *(byte*)((nint)self + 4110) && 0 != IsWindowVisible(*(HWND__**)((nint)self + 32)))
            {
                WndShowWindow((CWnd*)self, 0);
                // Returning right after hiding skips WndDefault, so the default size handling
                // never sees this message.
                return;
            }
        }
        WndDefault((CWnd*)self);
    }

    /// <summary>
    /// Closing follows three paths. With the byte at 4110 set and the window visible, the dialog is
    /// only hidden. Otherwise, if JMSShuttingDown is false and EDBStop(false) returns true,
    /// WndDefault runs the default close handling. In every remaining case, including when
    /// JMSShuttingDown is already true, the close message is dropped and the dialog stays open.
    /// </summary>
    internal static void JmsDlgOnClose(CJMSDlg* self)
    {
        if (0 != *(byte*)((nint)self + 4110) && 0 != IsWindowVisible(*(HWND__**)((nint)self + 32)))
        {
            WndShowWindow((CWnd*)self, 0);
        }
        else if (false == JMSShuttingDown && EDBStop(false))
        {
            WndDefault((CWnd*)self);
        }
    }

    /// <summary>
    /// Passes destruction straight to WndOnDestroy; the dialog does no cleanup of its own fields
    /// here.
    /// </summary>
    internal static void JmsDlgOnDestroy(CJMSDlg* self)
    {
        WndOnDestroy((CWnd*)self);
    }

    /// <summary>
    /// Each GetBaseClass method in this class returns the runtime class from DialogGetThisClass.
    /// That makes the dialog base the parent of these dialogs in the runtime-class chain.
    /// </summary>
    internal static CRuntimeClass* PasswordGetBaseClass()
    {
        return DialogGetThisClass();
    }

    /// <summary>
    /// Exchanges the text of the edit control with ID 1007 with the ak at offset 168, then
    /// validates it.
    /// </summary>
    internal static void PasswordDoDataExchange(CJMPassword* self, CDataExchange* pDX)
    {
        var password = (ATL.ak*)((nint)self + 168);
        DDX_Text(pDX, 1007, password);
        // DDV_MaxChars has to follow DDX_Text for the same field. When saving, it checks the text
        // just read against the 10-character limit. When loading, it sets that limit on the
        // control.
        DDV_MaxChars(pDX, password, 10);
    }

    /// <summary>
    /// Returns bhc(); self is not read.
    /// </summary>
    internal static AFX_MSGMAP* PasswordGetMessageMap(CJMPassword* self)
    {
        return bhc();
    }

    /// <summary>
    /// PasswordDestructor, StringValDestructor and BxtyDestructor have empty bodies and release
    /// nothing.
    /// </summary>
    internal static void PasswordDestructor(CJMPassword* self)
    {
    }

    internal static void StringValDestructor(std.dx* self)
    {
    }

    internal static void BxtyDestructor(std.dy._Bxty* self)
    {
    }

    /// <summary>
    /// Reports 2147483647, which is int.MaxValue, whatever self holds.
    /// </summary>
    internal static uint StringMaxSize(std.dw* self)
    {
        return 2147483647U;
    }

    /// <summary>
    /// Returns a block whose address is a multiple of 32. It asks OperatorNew for 35 extra bytes:
    /// up to 31 to reach the next boundary, plus 4 more so the raw address always fits in the int
    /// just below the aligned one. The raw pointer is kept in that int.
    /// </summary>
    internal static void* AllocateAligned(uint _Bytes)
    {
        var padded = _Bytes + 35U;
        // If adding 35 wraps past uint.MaxValue, the sum comes out smaller than _Bytes. The
        // request then saturates at uint.MaxValue instead of becoming a tiny allocation.
        var size = padded > _Bytes ? padded : uint.MaxValue;
        var raw = (uint)OperatorNew(size);
        if (0U != raw)
        {
            // 4294967264 is 0xFFFFFFE0, which clears the low five bits. Example: raw 0x1004 plus
            // 35 is 0x1027, masked to 0x1020. The raw value 0x1004 is then written at 0x101C,
            // which still lies inside the block.
            var aligned = (void*)((raw + 35U) & 4294967264U);
            *(int*)((nint)aligned - 4) = (int)raw;
            return aligned;
        }
        _invalid_parameter_noinfo_noreturn();
        return null;
    }

    /// <summary>
    /// Throws the thread's last Win32 error as an HRESULT. Positive codes keep their low 16 bits
    /// and gain 0x80070000, so error 5 becomes 0x80070005. Codes that are 0 or negative as int pass
    /// through unchanged.
    /// </summary>
    internal static void ThrowLastError()
    {
        var error = GetLastError();
        ThrowHResult((int)error <= 0 ? (int)error : (int)(error & 65535U | 2147942400U));
    }

    /// <summary>
    /// Frees through GdipFree, the release that pairs with GdipAlloc.
    /// </summary>
    internal static void GdiplusFree(void* in_pVoid)
    {
        GdipFree(in_pVoid);
    }

    /// <summary>
    /// The first field of the Graphics object is the native graphics pointer, which is deleted
    /// here; the returned status is ignored.
    /// </summary>
    internal static void GraphicsDestructor(Gdiplus.Graphics* self)
    {
        GdipDeleteGraphics(*(Gdiplus.GpGraphics**)self);
    }

    /// <summary>
    /// Drops one user of GDI+ under the guard's critical section. When the count at offset 28
    /// reaches 0, GDI+ is shut down while the section is still held. The decrement, the test and
    /// the shutdown all happen inside one hold of the section.
    /// </summary>
    internal static void InitGdiPlusDecreaseRef(ATL.CImage.CInitGDIPlus* self)
    {
        var section = (_RTL_CRITICAL_SECTION*)((nint)self + 4);
        EnterCriticalSection(section);
        --*(int*)((nint)self + 28);
        if (0 == *(int*)((nint)self + 28))
        {
            InitGdiPlusReleaseGdiPlus(self);
        }
        LeaveCriticalSection(section);
    }

    /// <summary>
    /// Hands the bitmap at offset 4 back to the caller and resets the image fields, so this object
    /// no longer refers to that bitmap and the caller becomes responsible for it. The ints at 32
    /// and 36 go back to -1; the other fields go to 0.
    /// </summary>
    internal static HBITMAP__* ImageDetach(ATL.CImage* self)
    {
        var bitmap = *(HBITMAP__**)((nint)self + 4);
        *(int*)((nint)self + 4) = 0;
        *(int*)((nint)self + 8) = 0;
        *(int*)((nint)self + 12) = 0;
        *(int*)((nint)self + 16) = 0;
        *(int*)((nint)self + 24) = 0;
        *(int*)((nint)self + 20) = 0;
        *(int*)((nint)self + 32) = -1;
        *(int*)((nint)self + 36) = -1;
        *(byte*)((nint)self + 29) = 0;
        *(byte*)((nint)self + 28) = 0;
        return bitmap;
    }

    /// <summary>
    /// Gives counted access to a memory device context that holds the image's bitmap. The count at
    /// offset 44 rises on every call. Only the first call, when no DC is cached at offset 40,
    /// creates one via bka(bfe()), selects the bitmap at offset 4 into it, and saves the previously
    /// selected object at offset 48. Each call must be paired with ImageReleaseDC.
    /// </summary>
    internal static HDC__* ImageGetDC(ATL.CImage* self)
    {
        ++*(int*)((nint)self + 44);
        if (0 == *(int*)((nint)self + 40))
        {
            var dc = bka(bfe());
            *(HDC__**)((nint)self + 40) = dc;
            *(void**)((nint)self + 48) = SelectObject(dc, *(void**)((nint)self + 4));
        }
        return *(HDC__**)((nint)self + 40);
    }

    /// <summary>
    /// Undoes one ImageGetDC. Only when the count returns to 0 is the saved object selected back
    /// and the DC handed to bkb(bfe(), ...). Restoring the saved object first takes the bitmap out
    /// of the DC before the DC is passed on.
    /// </summary>
    internal static void ImageReleaseDC(ATL.CImage* self)
    {
        --*(int*)((nint)self + 44);
        if (0 == *(int*)((nint)self + 44))
        {
            SelectObject(*(HDC__**)((nint)self + 40), *(void**)((nint)self + 48));
            bkb(bfe(), *(HDC__**)((nint)self + 40));
            *(int*)((nint)self + 40) = 0;
        }
    }

    /// <summary>
    /// Appends a start pattern of 12 one-byte bit values to the array at offset 1833, using the int
    /// at 5833 as the write index. Type 0 writes 3 ones then 9 zeros; any other type writes 7 ones
    /// then 5 zeros. Example: with the index at 20 and type 0, offsets 1853 to 1855 become 1,
    /// offsets 1856 to 1864 become 0, and the index ends at 32.
    /// </summary>
    internal static void DocPutStartBits(CJmuDoc* self, int type)
    {
        var ones = 0 == type ? 3 : 7;
        var zeros = 0 == type ? 9 : 5;
        for (var bit = 0; bit < ones + zeros; bit++)
        {
            // The index is re-read on every pass because the field itself is what advances.
            var index = *(int*)((nint)self + 5833);
            *(byte*)((nint)self + index + 1833) = (byte)(bit < ones ? 1 : 0);
            *(int*)((nint)self + 5833) += 1;
        }
    }

    /// <summary>
    /// Emits one input byte through blm. Values below 128 are sent as they are. Values from 128 up
    /// are replaced by the byte at offset 986 + 2 * value, so only every second byte of that table
    /// is used. Example: 200 emits the byte at offset 1386.
    /// </summary>
    internal static void DocPutByte(CJmuDoc* self, int @byte)
    {
        if (128 > @byte)
        {
            blm(self, @byte);
            // After a 13 (carriage return), the zero-terminated text at offset 1196 is emitted.
            // The countdown below may then add the text at offset 1188.
            if (13 == @byte)
            {
                for (var text = *(sbyte**)((nint)self + 1196); 0 != *text; text++)
                {
                    var ch = *text;
                    // Any byte of -1 in the text is emitted as 0. A real 0 would end the loop, so
                    // this is the only way these texts can send a zero byte.
                    blm(self, ch != -1 ? ch : (sbyte)0);
                }
                // While the flag at 1725 is nonzero, each carriage return counts down the int at
                // 1721. On the return that brings it to 0, the flag is cleared and the text at
                // 1188 is emitted once. Example: with the flag set and the counter at 2, the first
                // 13 leaves 1, and the second reaches 0 and appends the extra text.
                if (0 != *(int*)((nint)self + 1725))
                {
                    --*(int*)((nint)self + 1721);
                    if (0 == *(int*)((nint)self + 1721))
                    {
                        *(int*)((nint)self + 1725) = 0;
                        for (var text = *(sbyte**)((nint)self + 1188); 0 != *text; text++)
                        {
                            var ch = *text;
                            blm(self, ch != -1 ? ch : (sbyte)0);
                        }
                    }
                }
            }
        }
        else
        {
            blm(self, *(sbyte*)((nint)self + 2 * @byte + 986));
        }
    }

    /// <summary>
    /// Frees the wide buffer only when it is not the inline buffer that starts 4 bytes into the
    /// object. A null pointer left by WideStringConstruct also differs from that address and goes
    /// to free, which accepts and ignores null.
    /// </summary>
    internal static void WideStringDestructor(ATL.an* self)
    {
        var buffer = *(char**)self;
        if ((nint)buffer != (nint)self + 4)
        {
            free(buffer);
        }
    }

    /// <summary>
    /// Converts a zero-terminated multibyte string in code page nCodePage to wide characters,
    /// keeping the buffer pointer at offset 0. The buffer starts as the inline area 4 bytes into
    /// the object, 128 wide characters long. It moves to the heap only when the text needs more
    /// room. A null psz leaves a null pointer and converts nothing.
    /// </summary>
    internal static void WideStringConstruct(ATL.an* self, sbyte* psz, uint nCodePage)
    {
        if (null == psz)
        {
            *(int*)self = 0;
            return;
        }
        var end = psz;
        while (0 != *end)
        {
            end++;
        }
        // The length includes the terminator, so the wide result is terminated too. Example: "abc"
        // gives 4, which fits the inline buffer; a 200-byte string gives 201 and moves to calloc
        // memory.
        var length = (int)(end - psz + 1);
        var fixedBuffer = (char*)((nint)self + 4);
        *(char**)self = fixedBuffer;
        // The pointer field is set to the inline buffer before this call because
        // AllocateHeapBuffer chooses between reuse, calloc and _recalloc by comparing the current
        // pointer with the inline address.
        AllocateHeapBuffer((char**)self, length, fixedBuffer, 128);
        // The first attempt sizes the output at one wide character per input byte. If the result
        // does not fit, or the conversion fails for any other reason, the call returns 0.
        if (0 == MultiByteToWideChar(nCodePage, 0U, psz, length, *(char**)self, length))
        {
            // Error 122 is the one case that is retried. The required count is requested with a
            // null buffer, the storage is resized to that count, and the conversion runs again.
            if (122U == GetLastError())
            {
                var required = MultiByteToWideChar(nCodePage, 0U, psz, length, null, 0);
                AllocateHeapBuffer((char**)self, required, fixedBuffer, 128);
                if (0 != MultiByteToWideChar(nCodePage, 0U, psz, length, *(char**)self, required))
                {
                    return;
                }
            }
            // Any other error, or a failed retry, releases a heap buffer (never the inline one)
            // and then throws from the last error.
            FreeHeapBuffer(*(char**)self, fixedBuffer, 128);
            ThrowLastError();
        }
    }

    /// <summary>
    /// Adds two uint values, or throws the HRESULT -2147024362 when the sum would exceed
    /// uint.MaxValue. The test subtracts instead of adding, so the check itself cannot wrap.
    /// Example: 0xFFFFFFF0 + 0x20 leaves room 15, which is less than 32, so it throws; 10 + 20
    /// returns 30.
    /// </summary>
    internal static uint AddWithOverflowCheck(uint tLeft, uint tRight)
    {
        if (uint.MaxValue - tLeft >= tRight)
        {
            return tLeft + tRight;
        }
        ThrowHResult(-2147024362);
        return 0;
    }

    /// <summary>
    /// Releases pBuff only when it is a heap buffer rather than the inline one; nFixedBufferLength
    /// is not used.
    /// </summary>
    internal static void FreeHeapBuffer(char* pBuff, char* pszFixedBuffer, int nFixedBufferLength)
    {
        if (pBuff != pszFixedBuffer)
        {
            free(pBuff);
        }
    }

    /// <summary>
    /// Points *ppBuff at storage for nLength wide characters, preferring the inline buffer of
    /// nFixedBufferLength characters. Four moves are possible: heap to a resized heap block through
    /// _recalloc, heap back to inline with the heap block freed, inline to new calloc memory, or
    /// inline kept. Null pointer arguments and a negative length throw -2147024809 before anything
    /// changes.
    /// </summary>
    internal static void AllocateHeapBuffer(char** ppBuff, int nLength, char* pszFixedBuffer, int nFixedBufferLength)
    {
        if (null == ppBuff)
        {
            ThrowHResult(-2147024809);
        }
        if (0 > nLength)
        {
            ThrowHResult(-2147024809);
        }
        if (null == pszFixedBuffer)
        {
            ThrowHResult(-2147024809);
        }
        var current = *ppBuff;
        // A current pointer that differs from the inline buffer means the storage is already on
        // the heap.
        if (pszFixedBuffer != current)
        {
            if (nLength > nFixedBufferLength)
            {
                // _recalloc keeps the old contents and zeroes any added space. If it returns null,
                // the old block is still valid, and *ppBuff still points to it when the exception
                // is thrown.
                var resized = (char*)_recalloc(current, (uint)nLength, 2U);
                if (null == resized)
                {
                    ThrowHResult(-2147024882);
                }
                *ppBuff = resized;
            }
            else
            {
                // Shrinking to a length that fits returns to the inline buffer; the heap contents
                // are not copied across.
                free(current);
                *ppBuff = pszFixedBuffer;
            }
        }
        else
        {
            // Leaving the inline buffer allocates fresh zeroed memory without copying the inline
            // contents. That suits WideStringConstruct, which converts into the buffer afterwards.
            if (nLength > nFixedBufferLength)
            {
                *ppBuff = (char*)calloc((uint)nLength, 2U);
            }
            else
            {
                *ppBuff = pszFixedBuffer;
            }
        }
        // Catches a null result from calloc. The inline path cannot produce null, and a null from
        // _recalloc has already thrown.
        if (null == *ppBuff)
        {
            ThrowHResult(-2147024882);
        }
    }

    internal static CRuntimeClass* LoggingGetBaseClass()
    {
        return DialogGetThisClass();
    }

    /// <summary>
    /// Binds control ID 1002 to the window object embedded at offset 168.
    /// </summary>
    internal static void LoggingDoDataExchange(CLoggingDlg* self, CDataExchange* pDX)
    {
        DDX_Control(pDX, 1002, (CWnd*)((nint)self + 168));
    }

    internal static CRuntimeClass* MailGetBaseClass()
    {
        return DialogGetThisClass();
    }

    /// <summary>
    /// No controls are exchanged. TerminalsDoDataExchange and PrintersDoDataExchange are empty in
    /// the same way.
    /// </summary>
    internal static void MailDoDataExchange(CMailDlg* self, CDataExchange* pDX)
    {
    }

    internal static AFX_MSGMAP* MailGetMessageMap(CMailDlg* self)
    {
        return bmp();
    }

    /// <summary>
    /// Runs the base dialog initialisation, discards its result and returns 1, which tells the
    /// framework to set the initial focus as usual.
    /// </summary>
    internal static int MailOnInitDialog(CMailDlg* self)
    {
        DialogOnInitDialog((CDialog*)self);
        return 1;
    }

    /// <summary>
    /// OK is handled entirely by bmz; DialogOnOK is not called here.
    /// </summary>
    internal static void MailOnOk(CMailDlg* self)
    {
        bmz(self);
    }

    /// <summary>
    /// With an empty handler, the base DialogOnCancel is never reached, so cancel does not end this
    /// dialog. TerminalsOnCancel behaves the same way.
    /// </summary>
    internal static void MailOnCancel(CMailDlg* self)
    {
    }

    /// <summary>
    /// Searches for the zero-terminated _Ptr starting at _Off. The object stores its characters in
    /// place when the value at offset 20 is below 16, and through the pointer at offset 0
    /// otherwise. The count at offset 16 is the length searched. The result is the match position,
    /// or uint.MaxValue when there is none.
    /// </summary>
    internal static uint StdStringFind(std.dw* self, sbyte* _Ptr, uint _Off)
    {
        var end = _Ptr;
        while (0 != *end)
        {
            end++;
        }
        var length = (int)(end - _Ptr);
        var data = (sbyte*)self;
        if (16U <= *(uint*)((nint)self + 20))
        {
            data = *(sbyte**)self;
        }
        return FindInBuffer(data, *(uint*)((nint)self + 16), _Off, _Ptr, (uint)length);
    }

    /// <summary>
    /// Finds the first match of _Needle at or after _Start_at. It first checks that the needle can
    /// fit from the start position at all. It then jumps between occurrences of the needle's first
    /// byte and compares the whole needle at each. Example: haystack "abcabd", needle "abd", start
    /// 0: position 0 fails at the third byte, the scan skips to position 3, and 3 is returned.
    /// </summary>
    internal static uint FindInBuffer(sbyte* _Haystack, uint _Hay_size, uint _Start_at, sbyte* _Needle, uint _Needle_size)
    {
        // This test also covers a start near or past the end. With size 6 and a 3-byte needle, any
        // _Start_at above 3 returns uint.MaxValue without reading memory.
        if (_Needle_size <= _Hay_size && _Start_at <= _Hay_size - _Needle_size)
        {
            // An empty needle matches at _Start_at itself, even when that equals _Hay_size.
            if (0U == _Needle_size)
            {
                return _Start_at;
            }
            // last is one past the final position where a full match can begin, so comparisons
            // never read beyond the haystack.
            var last = _Haystack + (_Hay_size - _Needle_size) + 1;
            var first = *_Needle;
            for (var candidate = _Haystack + _Start_at; ; candidate++)
            {
                var remaining = (uint)(last - candidate);
                // remaining counts the starting positions left. It reaches 0 when no later byte
                // equals the needle's first byte.
                while (0U != remaining && *candidate != first)
                {
                    candidate++;
                    remaining--;
                }
                if (0U == remaining)
                {
                    return uint.MaxValue;
                }
                var matched = 0U;
                while (matched < _Needle_size && ((byte*)candidate)[matched] == ((byte*)_Needle)[matched])
                {
                    matched++;
                }
                if (matched == _Needle_size)
                {
                    // The result is measured from the start of the haystack, not from _Start_at.
                    return (uint)(candidate - _Haystack);
                }
            }
        }
        return uint.MaxValue;
    }

    internal static CRuntimeClass* TerminalsGetBaseClass()
    {
        return DialogGetThisClass();
    }

    internal static void TerminalsDoDataExchange(CTerminalsDlg* self, CDataExchange* pDX)
    {
    }

    internal static AFX_MSGMAP* TerminalsGetMessageMap(CTerminalsDlg* self)
    {
        return bor();
    }

    internal static int TerminalsOnInitDialog(CTerminalsDlg* self)
    {
        DialogOnInitDialog((CDialog*)self);
        return 1;
    }

    /// <summary>
    /// OK closes the window through WndCloseWindow rather than going through DialogOnOK.
    /// </summary>
    internal static void TerminalsOnOk(CTerminalsDlg* self)
    {
        WndCloseWindow((CWnd*)self);
    }

    internal static void TerminalsOnCancel(CTerminalsDlg* self)
    {
    }

    /// <summary>
    /// Empty, so this handler does not pass destruction on to WndOnDestroy.
    /// </summary>
    internal static void TerminalsOnDestroy(CTerminalsDlg* self)
    {
    }

    /// <summary>
    /// Leaves showing and hiding entirely to default handling.
    /// </summary>
    internal static void TerminalsOnShowWindow(CTerminalsDlg* self, int bShow, uint nStatus)
    {
        WndDefault((CWnd*)self);
    }

    internal static CRuntimeClass* PrintersGetBaseClass()
    {
        return DialogGetThisClass();
    }

    internal static void PrintersDoDataExchange(CPrintersDlg* self, CDataExchange* pDX)
    {
    }

    internal static AFX_MSGMAP* PrintersGetMessageMap(CPrintersDlg* self)
    {
        return bpg();
    }

    /// <summary>
    /// After base initialisation, this starts timer 1 with a 30000 ms (30 second) period on the
    /// window whose handle is at offset 32. It then creates the document object stored at offset
    /// 168.
    /// </summary>
    internal static int PrintersOnInitDialog(CPrintersDlg* self)
    {
        DialogOnInitDialog((CDialog*)self);
        SetTimer(*(HWND__**)((nint)self + 32), 1U, 30000U, null);
        // A null from OperatorNew leaves the document pointer null, and bko is not called.
        var memory = (CJmuDoc*)OperatorNew(1235191U);
        var constructed = false;
        CJmuDoc* document;
        // If bko throws, constructed is still false, so the finally block returns the raw 1235191
        // bytes with the sized delete, using the size that was requested. On success, the memory
        // belongs to the document.
        try
        {
            document = null == memory ? null : bko(memory);
            constructed = true;
        }
        finally
        {
            if (false == constructed)
            {
                delete(memory, 1235191U);
            }
        }
        *(CJmuDoc**)((nint)self + 168) = document;
        // Returns 1 whether or not the document was created.
        return 1;
    }

    /// <summary>
    /// Run-length encodes buf in place and returns the new length. Byte 254 is the escape. A run of
    /// 4 to 255 equal bytes, or any 254 byte, becomes the three bytes 254, value, count. Other runs
    /// of up to 3 bytes are copied unchanged. Example: 7 7 7 7 7 becomes 254 7 5, so five bytes
    /// shrink to three.
    /// </summary>
    internal static int compress(byte* buf, int size)
    {
        var output = 0;
        var input = 0;
        // A size of 0 or less gives 0 without touching the buffer.
        if (0 >= size)
        {
            return 0;
        }
        do
        {
            // Output is written into the same buffer the input is read from, so output must not
            // pass input. Once it has, unread input may already be overwritten, so the method
            // gives up and returns size + 1, longer than the input. Example: a lone 254 needs 3
            // output bytes for 1 input byte.
            if (output > input)
            {
                return size + 1;
            }
            var value = buf[input];
            var run = 1;
            if (value == buf[input + 1])
            {
                // Run counting stops at 255, the largest count that fits the count byte, or when
                // run + input reaches size.
                while (255 > run && run + input < size)
                {
                    ++run;
                    if (value != buf[input + run])
                    {
                        break;
                    }
                }
            }
            // A 254 is escaped even in a run of 1. Every 254 in the output therefore starts a
            // triple.
            if (4 <= run || 254 == value)
            {
                buf[output++] = 254;
                buf[output++] = value;
                buf[output++] = (byte)run;
                input += run;
            }
            else
            {
                // Short runs of 1 to 3 ordinary bytes take no more room copied than encoded, so
                // they are copied byte for byte.
                for (; 0 < run; --run)
                {
                    buf[output++] = buf[input++];
                }
            }
        } while (input < size);
        return output;
    }

    /// <summary>
    /// Caps rec_size by rec_type: type 1 to 1024, type 2 to 256, and any other type except 100 to
    /// 4096. Type 100 forces exactly 16384 whatever the old value. Sizes already within the cap are
    /// kept. Example: type 2 with rec_size 2000 becomes 256; type 1 with 500 stays 500.
    /// </summary>
    internal static void adj_recsize()
    {
        int limit;
        if (1 == rec_type)
        {
            limit = 1024;
        }
        else if (2 == rec_type)
        {
            limit = 256;
        }
        else
        {
            if (100 == rec_type)
            {
                rec_size = 16384;
                return;
            }
            limit = 4096;
        }
        rec_size = rec_size <= limit ? rec_size : limit;
    }

    /// <summary>
    /// Fills the pattern d in place from the name s, position by position. Ordinary characters in d
    /// are kept while s advances in step. A 63 ('?') takes the character at the same place in s. A
    /// 42 ('*') switches to copying the whole rest of s, terminator included, over the rest of d.
    /// Example: d "A?C*" with s "XYZW" gives "AYCW".
    /// </summary>
    internal static void upd_wild(sbyte* d, sbyte* s)
    {
        var wildcard = false;
        for (; ; )
        {
            var ch = *d;
            if (42 == ch)
            {
                wildcard = true;
            }
            else if (false == wildcard && 63 != ch)
            {
                // When d reaches its own terminator outside wildcard mode, the fill ends and the
                // rest of d is unchanged.
                ++d;
                if (0 == ch)
                {
                    break;
                }
                // Once s is exhausted it stops advancing, so a later '?' copies its terminator and
                // cuts d short at that point.
                if (0 == *s)
                {
                    continue;
                }
                ++s;
                continue;
            }
            // Copying stops after a 0 is written, so leaving through this branch always leaves d
            // terminated.
            var copied = *s;
            *d = copied;
            ++d;
            ++s;
            if (0 == copied)
            {
                break;
            }
        }
    }

    /// <summary>
    /// Copies size bytes from source to dest, overlap allowed. The source comes first here, the
    /// reverse of memmove's order.
    /// </summary>
    internal static void movmem(sbyte* source, sbyte* dest, int size)
    {
        memmove(dest, source, (uint)size);
    }

    /// <summary>
    /// Builds a file name from drive, path, node and extension, writing one character per pass and
    /// at most 64 characters. A backslash is inserted after a path that does not already end in
    /// one. A dot is added only when the extension is not empty. Example: "C:", "\DATA", "FILE" and
    /// "TXT" give "C:\DATA\FILE.TXT", the reverse of strsfn.
    /// </summary>
    internal static void strmfn(sbyte* file, sbyte* drive, sbyte* path, sbyte* node, sbyte* ext)
    {
        var remaining = 64;
        var needSeparator = false;
        var needDot = true;
        do
        {
            --remaining;
            if (0 != *drive)
            {
                *file = *drive;
                ++file;
                ++drive;
            }
            else if (0 != *path)
            {
                var ch = *path;
                *file = ch;
                ++file;
                ++path;
                // Tracks whether the last path character was something other than a backslash.
                // With an empty path it stays false, so no separator is added before the node.
                needSeparator = 92 != ch;
            }
            else if (needSeparator)
            {
                needSeparator = false;
                *file = 92;
                ++file;
            }
            else if (0 != *node)
            {
                *file = *node;
                ++file;
                ++node;
            }
            else
            {
                // An empty extension ends the name here without a trailing dot.
                if (0 == *ext)
                {
                    *file = 0;
                    return;
                }
                // The dot is written on the first pass that reaches the extension; the extension's
                // characters follow on later passes.
                if (needDot)
                {
                    *file = 46;
                    ++file;
                    needDot = false;
                }
                else
                {
                    *file = *ext;
                    ++file;
                    ++ext;
                }
            }
        } while (0 < remaining);
    }

    /// <summary>
    /// Splits a file name into drive, path, node and extension, the reverse of strmfn. All outputs
    /// start empty, and names of 64 or more characters are cut to 63 by writing a terminator into
    /// file itself. The path keeps its leading backslash but drops the one before the node, unless
    /// the path is the root. Example: "C:\DATA\FILE.TXT" gives "C:", "\DATA", "FILE" and "TXT".
    /// </summary>
    internal static void strsfn(sbyte* file, sbyte* drive, sbyte* path, sbyte* node, sbyte* ext)
    {
        *drive = 0;
        *path = 0;
        *node = 0;
        *ext = 0;
        var length = 0;
        while (64 > length && 0 != file[length])
        {
            ++length;
        }
        if (length == 64)
        {
            file[63] = 0;
            length = 63;
        }
        var start = 0;
        // 58 is ':'; a colon in the second position marks a two-character drive such as "C:".
        if (58 == file[1])
        {
            movmem(file, drive, 2);
            drive[2] = 0;
            start = 2;
        }
        // Searches backwards for the last backslash at or after start. separator ends below start
        // when there is none.
        var separator = length - 1;
        if (separator >= start)
        {
            while (92 != file[separator])
            {
                if (--separator < start)
                {
                    break;
                }
            }
        }
        // A backslash right at start is the root, so path becomes "\" alone. Example: "C:\X" gives
        // path "\" and node "X".
        if (separator == start)
        {
            *path = 92;
            path[1] = 0;
            ++start;
        }
        else if (separator > start)
        {
            // The path excludes the separator before the node; strmfn puts it back.
            var pathLength = separator - start;
            movmem(file + start, path, pathLength);
            path[pathLength] = 0;
            start = separator + 1;
        }
        if (start < length)
        {
            var dot = start;
            // Finds the first dot after the path, so "A.B.C" gives node "A" and extension "B.C".
            while (46 != file[dot])
            {
                if (++dot >= length)
                {
                    break;
                }
            }
            // With no dot, dot reaches length: the whole rest becomes the node, start moves past
            // the end, and the extension stays empty. With a name that starts with a dot, dot
            // equals start: the node stays empty and the extension receives the whole rest, dot
            // included.
            if (dot > start)
            {
                var nodeLength = dot - start;
                movmem(file + start, node, nodeLength);
                node[nodeLength] = 0;
                start = dot + 1;
            }
            if (start < length)
            {
                var extLength = length - start;
                movmem(file + start, ext, extLength);
                ext[extLength] = 0;
            }
        }
    }

    /// <summary>
    /// Returns the GCHandle whose raw value is in lockHandle, boxed, or null when none is stored.
    /// </summary>
    [SecurityCritical]
    [DebuggerStepThrough]
    internal static ValueType GetLockHandle()
    {
        if (null != lockHandle)
        {
            return (ValueType)GCHandle.FromIntPtr(new IntPtr(lockHandle));
        }
        return null;
    }

    /// <summary>
    /// Replaces the lock object: lockHandle is cleared first, and the new object is handed to bpu.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static void SetLockObject(object value)
    {
        lockHandle = null;
        bpu(value);
    }

    /// <summary>
    /// The lock exists when bpv() returns non-null. EnterLock and ExitLock use that same object as
    /// the monitor.
    /// </summary>
    [SecurityCritical]
    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsLockInitialized()
    {
        return null != bpv();
    }

    /// <summary>
    /// Creates the lock object on first use and counts one reference. Creating a new object also
    /// resets lockRefCount to 0, so counts left from an earlier lock cannot carry over.
    /// </summary>
    [SecurityCritical]
    [DebuggerStepThrough]
    internal static void AddLockRef()
    {
        if (false == IsLockInitialized())
        {
            SetLockObject(new object());
            lockRefCount = 0;
        }
        ++lockRefCount;
    }

    /// <summary>
    /// Drops one reference; the call that brings the count to 0 calls bpw.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static void RemoveLockRef()
    {
        if (0 == --lockRefCount)
        {
            bpw();
        }
    }

    /// <summary>
    /// Blocks until the calling thread owns the monitor of the object from bpv(). Monitor.Enter
    /// lets the owner enter again, so each enter needs its own exit.
    /// </summary>
    [SecurityCritical]
    [DebuggerStepThrough]
    internal static void EnterLock()
    {
        Monitor.Enter(bpv());
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static void ExitLock()
    {
        Monitor.Exit(bpv());
    }

    /// <summary>
    /// Enters the lock only if it exists and reports whether it did. TryExitLock re-checks the same
    /// condition rather than using this result.
    /// </summary>
    [SecurityCritical]
    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool TryEnterLock()
    {
        var entered = false;
        if (IsLockInitialized())
        {
            EnterLock();
            entered = true;
        }
        return entered;
    }

    /// <summary>
    /// Exits only if the lock exists; it cannot tell whether this thread entered it.
    /// </summary>
    [SecurityCritical]
    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool TryExitLock()
    {
        var exited = false;
        if (IsLockInitialized())
        {
            ExitLock();
            exited = true;
        }
        return exited;
    }

    /// <summary>
    /// Adds a reference, creating the lock if needed, and reports whether the lock is now present.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool InitializeLock()
    {
        AddLockRef();
        return IsLockInitialized();
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal static void ReleaseLock()
    {
        RemoveLockRef();
    }

    /// <summary>
    /// Appends func to an exit-callback list whose begin and end pointers are kept encoded. Under
    /// the lock, it decodes both pointers, grows the block when it is full, stores func at end,
    /// advances end and re-encodes both. Returns 0 when func was stored. Returns -1 when func is
    /// null, the lock does not exist, or even the smaller fallback growth could not get memory.
    /// </summary>
    [SecurityCritical]
    internal static int _atexit_helper(delegate*<void> func, uint* __pexit_list_size, delegate*<void>** __ponexitend_e, delegate*<void>** __ponexitbegin_e)
    {
        delegate*<void> registered = null;
        if (null == func)
        {
            return -1;
        }
        // Without the lock, nothing is appended and -1 is returned.
        if (TryEnterLock())
        {
            try
            {
                try
                {
                    var begin = (delegate*<void>*)DecodePointer(*__ponexitbegin_e);
                    var end = (delegate*<void>*)DecodePointer(*__ponexitend_e);
                    // used is measured in bytes; shifting it right by 2 turns it into a count of
                    // 4-byte slots.
                    var used = (int)((nint)end - (nint)begin);
                    // The list is full once the slot count reaches the capacity. Example: capacity
                    // 32 with 32 slots used gives 31 < 32, so the block grows.
                    if (*__pexit_list_size - 1U < (uint)used >> 2)
                    {
                        try
                        {
                            var bytes = *__pexit_list_size * 4U;
                            // Growth doubles the block but adds at most 2048 bytes (512 slots) per
                            // step. Example: capacity 32 (128 bytes) grows to 256 bytes and
                            // capacity 64; capacity 1024 (4096 bytes) grows to 6144 bytes and
                            // capacity 1536.
                            var grow = bytes < 2048U ? bytes : 2048U;
                            var moved = Marshal.ReAllocHGlobal(new IntPtr(begin), new IntPtr((int)(bytes + grow)));
                            // end is rebuilt from its byte offset because the block may have
                            // moved.
                            end = (delegate*<void>*)((nint)moved.ToPointer() + used);
                            begin = (delegate*<void>*)moved.ToPointer();
                            var size = *__pexit_list_size;
                            *__pexit_list_size = size + (512U < size ? 512U : size);
                        }
                        catch (OutOfMemoryException)
                        {
                            // If doubling fails, a second attempt asks for only 16 more bytes,
                            // four slots. If that also fails, the outer handler swallows the
                            // exception and -1 is returned.
                            var moved = Marshal.ReAllocHGlobal(new IntPtr(begin), new IntPtr((int)(*__pexit_list_size * 4U + 16U)));
                            end = (delegate*<void>*)((nint)moved.ToPointer() - (nint)begin + (nint)end);
                            begin = (delegate*<void>*)moved.ToPointer();
                            *__pexit_list_size += 4U;
                        }
                    }
                    *end = func;
                    end++;
                    // registered is set only after the store. The code after the finally block
                    // uses it to tell whether the append happened, even when an
                    // OutOfMemoryException was swallowed.
                    registered = func;
                    *__ponexitbegin_e = (delegate*<void>*)EncodePointer(begin);
                    *__ponexitend_e = (delegate*<void>*)EncodePointer(end);
                }
                catch (OutOfMemoryException)
                {
                }
            }
            finally
            {
                // The lock is released on every path, including exceptions other than
                // OutOfMemoryException, which still propagate.
                TryExitLock();
            }
            if (null != registered)
            {
                return 0;
            }
        }
        return -1;
    }

    /// <summary>
    /// Sets up the list held in bcn, bcr and bco. The encoded address of a 128-byte block goes into
    /// both bcn and bcr, and bco gets 32, the same values _initatexit_app_domain stores for the
    /// per-domain list. Returns 1 on success, or 0 with nothing allocated when no lock could be set
    /// up.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static int _initatexit_m()
    {
        var result = 0;
        if (InitializeLock())
        {
            var block = Marshal.AllocHGlobal(128);
            bcn = (delegate*<void>*)EncodePointer(block.ToPointer());
            bcr = bcn;
            bco = 32U;
            result = 1;
        }
        return result;
    }

    /// <summary>
    /// Sets up the per-domain exit list: 32 slots in a 128-byte block, with begin and end both at
    /// its start. Unlike _initatexit_m, it returns 1 even when InitializeLock reports no lock and
    /// nothing is allocated.
    /// </summary>
    [SecurityCritical]
    [DebuggerStepThrough]
    internal static int _initatexit_app_domain()
    {
        if (InitializeLock())
        {
            var block = Marshal.AllocHGlobal(128);
            __onexitbegin_app_domain = (delegate*<void>*)EncodePointer(block.ToPointer());
            __onexitend_app_domain = __onexitbegin_app_domain;
            __exit_list_size_app_domain = 32U;
        }
        return 1;
    }

    /// <summary>
    /// Raises the exception used when cleanup after a load failure fails too, carrying both the
    /// original exception and the later one.
    /// </summary>
    internal static void ThrowNestedModuleLoadException(Exception innerException, Exception nestedException)
    {
        throw new ModuleLoadExceptionHandlerException("A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n", innerException, nestedException);
    }

    internal static void ThrowModuleLoadException(string errorMessage)
    {
        throw new ModuleLoadException(errorMessage);
    }

    internal static void ThrowModuleLoadException(string errorMessage, Exception innerException)
    {
        throw new ModuleLoadException(errorMessage, innerException);
    }

    /// <summary>
    /// Registers handler with ModuleUninitializer; InitializeUninitializer passes DomainUnload
    /// here.
    /// </summary>
    internal static void RegisterModuleUninitializer(EventHandler handler)
    {
        ModuleUninitializer._ModuleUninitializer.AddHandler(handler);
    }

    /// <summary>
    /// Copies a native GUID field by field: 4 bytes at offset 0, two 2-byte values at offsets 4 and
    /// 6, then single bytes at offsets 8 to 15. This is the order System.Guid's constructor takes
    /// its arguments in.
    /// </summary>
    [SecuritySafeCritical]
    internal static Guid ToGuid(_GUID* guid)
    {
        var result = new Guid((uint)*(int*)guid, *(ushort*)((nint)guid + 4), *(ushort*)((nint)guid + 6), *(byte*)((nint)guid + 8), *(byte*)((nint)guid + 9), *(byte*)((nint)guid + 10), *(byte*)((nint)guid + 11), *(byte*)((nint)guid + 12), *(byte*)((nint)guid + 13), *(byte*)((nint)guid + 14), *(byte*)((nint)guid + 15));
        return result;
    }

    /// <summary>
    /// True only when __scrt_native_dllmain_reason is greater than 1; 0 and 1 give false.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool __scrt_is_safe_for_managed_code()
    {
        return 1U < __scrt_native_dllmain_reason;
    }

    /// <summary>
    /// Ignores cookie, keeps a boxed int alive with GC.KeepAlive and returns 0. Its signature, int
    /// taking one pointer, matches UninitializeNative.
    /// </summary>
    [SecuritySafeCritical]
    internal static int KeepAliveCallback(void* cookie)
    {
        GC.KeepAlive(int.MaxValue);
        return 0;
    }

    /// <summary>
    /// True when bqo() holds and bcy is false, or when bqp() holds, bdf is false and native
    /// start-up is still uninitialized. UninitializeNative clears both bcy and bdf, so after it
    /// runs the result depends only on bqo(), bqp() and the start-up state.
    /// </summary>
    [SecuritySafeCritical]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool NeedsNativeInitialization()
    {
        return bqo() && false == bcy || (bqp() && false == bdf && __scrt_native_startup_state.uninitialized == __scrt_current_native_startup_state);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool GetInitializedFlag()
    {
        return bcw;
    }

    /// <summary>
    /// Each Reset method here returns one flag or Progress field to its starting value: 0, false or
    /// Progress.NotStarted.
    /// </summary>
    internal static void ResetInitialized()
    {
        initialized = 0;
    }

    internal static void ResetUninitialized()
    {
        uninitialized = 0;
    }

    internal static void ResetDefaultDomain()
    {
        isDefaultDomain = false;
    }

    internal static void ResetPerAppDomainProgress()
    {
        initializedPerAppDomain = Progress.NotStarted;
    }

    internal static void ResetPerProcessProgress()
    {
        initializedPerProcess = Progress.NotStarted;
    }

    internal static void ResetVtablesProgress()
    {
        initializedVtables = Progress.NotStarted;
    }

    internal static void ResetNativeProgress()
    {
        initializedNative = Progress.NotStarted;
    }

    /// <summary>
    /// Stores this phase's failure message in the status handle before calling bqs. A message read
    /// back through GetHandleString after a failure in bqs then names this phase.
    /// </summary>
    [SecuritySafeCritical]
    internal static void InitializeDefaultAppDomain(LanguageSupport* dllStatus)
    {
        SetHandleString((gr*)dllStatus, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
        bqs();
    }

    /// <summary>
    /// Stores this phase's failure message in the status handle, then registers DomainUnload so it
    /// runs when the module is unloaded.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static void InitializeUninitializer(LanguageSupport* dllStatus)
    {
        SetHandleString((gr*)dllStatus, "The C++ module failed to load during registration for the unload events.\n");
        RegisterModuleUninitializer(new EventHandler(DomainUnload));
    }

    /// <summary>
    /// Calls _app_exit_callback. DomainUnload and Cleanup both call this before deciding whether to
    /// run brj.
    /// </summary>
    [SecurityCritical]
    internal static void UninitializeAppDomain()
    {
        _app_exit_callback();
    }

    /// <summary>
    /// Shuts down native state. It runs _exit_callback and clears bcy and bdf. Only when bdc is set
    /// does it also run _cexit, mark native start-up as uninitialized and clear bdc. The cookie is
    /// ignored and 0 is returned.
    /// </summary>
    [SecurityCritical]
    internal static int UninitializeNative(void* cookie)
    {
        _exit_callback();
        bcy = false;
        if (bdc)
        {
            _cexit();
            __scrt_current_native_startup_state = __scrt_native_startup_state.uninitialized;
            bdc = false;
        }
        bdf = false;
        return 0;
    }

    /// <summary>
    /// Runs at most once per domain: only when initialized is nonzero and this caller is the first
    /// to swap uninitialized to 1. bcz is decremented first, and the domain that brings it to 0
    /// also calls brj after its own exit work.
    /// </summary>
    [PrePrepareMethod]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [SecurityCritical]
    internal static void DomainUnload(object A_0, EventArgs A_1)
    {
        if (0 != initialized && 0 == Interlocked.Exchange(ref uninitialized, 1))
        {
            // The result of the decrement is captured before UninitializeAppDomain runs. The
            // atomic decrement returns 0 to only one caller, so only the caller that reaches 0
            // runs brj, even when several threads unload at once.
            var lastDomain = 0 == Interlocked.Decrement(ref bcz);
            UninitializeAppDomain();
            if (lastDomain)
            {
                brj();
            }
        }
    }

    /// <summary>
    /// Undoes the count taken in LanguageSupportInitialize after a load failure, in the same order
    /// DomainUnload uses. Any exception here is rethrown as a nested load exception that keeps
    /// innerException, the failure that started the cleanup.
    /// </summary>
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [SecurityCritical]
    [DebuggerStepThrough]
    internal static void Cleanup(LanguageSupport* dllStatus, Exception innerException)
    {
        try
        {
            var lastDomain = 0 == Interlocked.Decrement(ref bcz);
            UninitializeAppDomain();
            if (lastDomain)
            {
                brj();
            }
        }
        catch (Exception nestedException)
        {
            ThrowNestedModuleLoadException(innerException, nestedException);
        }
        catch
        {
            // A non-Exception throw gives no object to pass on, so null is recorded as the nested
            // exception.
            ThrowNestedModuleLoadException(innerException, null);
        }
    }

    /// <summary>
    /// Allocates the GCHandle that stores the status message; LanguageSupportDestruct frees it. In
    /// between, GetHandleString and SetHandleString read and replace its target.
    /// </summary>
    [SecurityCritical]
    internal static LanguageSupport* LanguageSupportConstruct(LanguageSupport* dllStatus)
    {
        AllocHandle((gr*)dllStatus);
        return dllStatus;
    }

    [SecurityCritical]
    internal static void LanguageSupportDestruct(LanguageSupport* dllStatus)
    {
        FreeHandle((gr*)dllStatus);
    }

    /// <summary>
    /// Starts module initialisation. It puts a generic failure message in the status handle, counts
    /// this domain in bcz, then calls brg. On failure, the count is undone through Cleanup and a
    /// ModuleLoadException is thrown with whatever message the handle holds at that point.
    /// </summary>
    [SecurityCritical]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [DebuggerStepThrough]
    internal static void LanguageSupportInitialize(LanguageSupport* dllStatus)
    {
        var counted = false;
        RuntimeHelpers.PrepareConstrainedRegions();
        try
        {
            SetHandleString((gr*)dllStatus, "The C++ module failed to load.\n");
            RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
            }
            finally
            {
                // The increment sits in the finally block of a constrained region, so it cannot be
                // split by an asynchronous abort. counted is true exactly when bcz was raised.
                Interlocked.Increment(ref bcz);
                counted = true;
            }
            brg(dllStatus);
        }
        catch (Exception innerException)
        {
            // Cleanup runs only if the count was taken, so a failure before the increment does not
            // decrement bcz.
            if (counted)
            {
                Cleanup(dllStatus, innerException);
            }
            // The message is read after Cleanup, so it is the last text stored, not necessarily
            // the generic one set above.
            ThrowModuleLoadException(GetHandleString((gr*)dllStatus), innerException);
        }
        catch
        {
            if (counted)
            {
                Cleanup(dllStatus, null);
            }
            ThrowModuleLoadException(GetHandleString((gr*)dllStatus), null);
        }
    }

    /// <summary>
    /// The first 4 bytes of the status hold the GCHandle as an int; its target is read back as a
    /// string.
    /// </summary>
    [SecuritySafeCritical]
    internal static string GetHandleString(gr* dllStatus)
    {
        var handle = (GCHandle)new IntPtr(*(int*)dllStatus);
        return (string)handle.Target;
    }

    /// <summary>
    /// Replaces the handle's target with t and returns the same status pointer.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static gr* SetHandleString(gr* dllStatus, string t)
    {
        var handle = (GCHandle)new IntPtr(*(int*)dllStatus);
        handle.Target = t;
        return dllStatus;
    }

    /// <summary>
    /// Frees the GCHandle and zeroes the stored value, so the status no longer refers to it.
    /// </summary>
    [SecurityCritical]
    [DebuggerStepThrough]
    internal static void FreeHandle(gr* dllStatus)
    {
        var handle = (GCHandle)new IntPtr(*(int*)dllStatus);
        handle.Free();
        *(int*)dllStatus = 0;
    }

    /// <summary>
    /// GCHandle.Alloc(null) gives a normal handle with no target yet; SetHandleString fills it in
    /// later.
    /// </summary>
    [DebuggerStepThrough]
    [SecuritySafeCritical]
    internal static gr* AllocHandle(gr* dllStatus)
    {
        var handle = (IntPtr)GCHandle.Alloc(null);
        *(void**)dllStatus = handle.ToPointer();
        return dllStatus;
    }

    /// <summary>
    /// Handle of the module that contains ThisModule; ResolveMethodToken resolves tokens against
    /// it.
    /// </summary>
    [DebuggerStepThrough]
    internal static ModuleHandle GetThisModuleHandle()
    {
        return typeof(ThisModule).Module.ModuleHandle;
    }

    /// <summary>
    /// Treats the value of methodToken as a metadata method token rather than as code. The token is
    /// resolved in this module, and the resolved method's entry point is returned as a real
    /// function pointer.
    /// </summary>
    [SecurityCritical]
    [DebuggerStepThrough]
    internal static delegate*<void*> ResolveMethodToken(delegate*<void*> methodToken)
    {
        var module = GetThisModuleHandle();
        var method = module.ResolveMethodHandle((int)methodToken);
        var pointer = method.GetFunctionPointer();
        return (delegate*<void*>)pointer.ToPointer();
    }
}
