using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;

internal partial class Module
{
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static partial int CoInitializeEx(void* root, uint dwCoInit);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static partial int CoCreateInstance(_GUID* clsid, IUnknown* punkOuter, uint dwClsContext, _GUID* riid, void** ppv);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static unsafe partial int MultiByteToWideChar(uint CodePage, uint dwFlags, sbyte* lpMultiByteStr, int cbMultiByte, ushort* lpWideCharStr, int cchWideChar);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static partial void CoUninitialize();

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static unsafe partial void* @new(uint size);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static unsafe partial void delete(void* ptr);

	/// <summary>
	/// Zeroes the first four 32-bit fields so release logic sees no interfaces before any are
	/// created.
	/// </summary>
	[SpecialName]
	public unsafe static DvdController* DvdControllerConstruct(DvdController* m)
	{
		*(int*)m = 0;
		((int*)m)[1] = 0;
		((int*)m)[2] = 0;
		((int*)m)[3] = 0;
		// Flag value 2 asks for apartment-threaded COM; the result is not checked here, and the
		// destructor calls CoUninitialize only when the apartment mode matches.
		CoInitializeEx(null, 2u);
		return m;
	}

	public unsafe static void DvdControllerDestruct(DvdController* m)
	{
		// Interfaces are released before COM is uninitialized; releasing them after CoUninitialize
		// would call into a torn-down COM runtime.
		DvdControllerReleaseInterfaces(m);
		// A repeat initialization with the same mode succeeds only if the constructor's call did;
		// its extra reference is dropped together with the constructor's one.
		if (CoInitializeEx(null, 2u) >= 0)
		{
			CoUninitialize();
			CoUninitialize();
		}
	}

	public unsafe static void DvdControllerSetDvdPath(DvdController* m, sbyte* pszDvdPath)
	{
		// The wide path buffer starts at byte 16 and holds 259 characters, 518 bytes, and -1 makes
		// the conversion include the terminator.
		MultiByteToWideChar(0u, 0u, pszDvdPath, -1, (ushort*)((byte*)m + 16), 259);
	}

	public unsafe static void* DvdControllerDeletingDestruct(DvdController* m, uint n)
	{
		DvdControllerDestruct(m);
		// Bit 0 of n decides whether the memory is freed too; otherwise only the cleanup runs.
		if ((n & 1) != 0)
		{
			delete(m);
		}
		return m;
	}
}
