// Stand-in for the Windows functions DvdControl's Module declares without a body (ole32's CoInitializeEx,
// CoCreateInstance and CoUninitialize, kernel32's MultiByteToWideChar, the C++ runtime's operator new and delete).
// Mono cannot call them ("Method has zero rva"), so they get managed bodies here. Compiled into DvdControl.dll.
using System.Runtime.InteropServices;

internal partial class Module
{
	[System.ThreadStatic] static int comInits; // CoInitializeEx calls on this thread not yet paired with CoUninitialize

	public unsafe static partial int CoInitializeEx(void* root, uint dwCoInit) => comInits++ == 0 ? 0 : 1; // S_OK, then S_FALSE

	public unsafe static partial void CoUninitialize() { if (comInits > 0) comInits--; }

	// Only the DVD navigator is registered; an "interface pointer" is a handle of DvdNavigator's object table.
	public unsafe static partial int CoCreateInstance(_GUID* clsid, IUnknown* punkOuter, uint dwClsContext, _GUID* riid, void** ppv)
	{
		*ppv = null;
		if (comInits == 0) return unchecked((int)0x800401F0); // CO_E_NOTINITIALIZED
		if (clsid->Value != DvdNavigator.Clsid) return unchecked((int)0x80040154); // REGDB_E_CLASSNOTREG
		int unknown = DvdNavigator.Create(), itf;
		int hr = DvdNavigator.QueryInterface(unknown, riid->Value, out itf);
		DvdNavigator.Release(unknown);
		*ppv = (void*)itf;
		return hr;
	}

	// Code page 0 (CP_ACP) is the encoding Marshal.StringToHGlobalAnsi wrote; cbMultiByte -1 = up to and with the terminator.
	public static unsafe partial int MultiByteToWideChar(uint CodePage, uint dwFlags, sbyte* lpMultiByteStr, int cbMultiByte, ushort* lpWideCharStr, int cchWideChar)
	{
		string s = cbMultiByte < 0 ? Marshal.PtrToStringAnsi((System.IntPtr)lpMultiByteStr) + "\0" : Marshal.PtrToStringAnsi((System.IntPtr)lpMultiByteStr, cbMultiByte);
		if (s.Length > cchWideChar) return 0; // ERROR_INSUFFICIENT_BUFFER
		for (int i = 0; i < s.Length; i++) lpWideCharStr[i] = s[i];
		return s.Length;
	}

	public static unsafe partial void* @new(uint size)
	{
		byte* p = (byte*)Marshal.AllocHGlobal((int)size);
		for (uint i = 0; i < size; i++) p[i] = 0;
		return p;
	}

	public static unsafe partial void delete(void* ptr) => Marshal.FreeHGlobal((System.IntPtr)ptr);
}
