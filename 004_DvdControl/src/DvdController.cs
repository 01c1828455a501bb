using System;
using System.Runtime.InteropServices;

// DvdControl's native half: the DvdController object behind ManagedDvdController and its three operations.

internal struct _GUID { public Guid Value; }

internal struct IUnknown { }

// 536 bytes: four 32-bit interface slots (zeroed by DvdControllerConstruct) and, at byte 16, the WCHAR[260] path
// written by DvdControllerSetDvdPath. The slots hold 32-bit interface handles, so the layout is the same in 32- and 64-bit processes.
[StructLayout(LayoutKind.Explicit, Size = 536)]
internal unsafe struct DvdController
{
	[FieldOffset(0)] public fixed int Interfaces[4]; // 0: the DVD navigator's IDvdControl2, 1: its IDvdInfo2
	[FieldOffset(16)] public fixed char Path[260];
}

internal partial class Module
{
	// Creates the DVD navigator and points it at the path: 0, or an HRESULT error when no DVD is there.
	public unsafe static int DvdControllerInitializeInterfaces(DvdController* m)
	{
		_GUID clsid = new _GUID { Value = DvdNavigator.Clsid }, iid = new _GUID { Value = DvdNavigator.IidDvdControl2 };
		void* control;
		int hr = CoCreateInstance(&clsid, null, 1u, &iid, &control); // 1 = CLSCTX_INPROC_SERVER
		if (hr < 0) return hr;
		m->Interfaces[0] = (int)control;
		hr = DvdNavigator.QueryInterface(m->Interfaces[0], DvdNavigator.IidDvdInfo2, out m->Interfaces[1]);
		return hr < 0 ? hr : DvdNavigator.Of(m->Interfaces[0]).SetDVDDirectory(new string(m->Path));
	}

	public unsafe static void DvdControllerReleaseInterfaces(DvdController* m)
	{
		for (int i = 0; i < 4; i++)
		{
			if (m->Interfaces[i] != 0) DvdNavigator.Release(m->Interfaces[i]);
			m->Interfaces[i] = 0;
		}
	}

	// The ID of the disc InitializeInterfaces found (IDvdInfo2::GetDiscID); 0 when there is none.
	public unsafe static ulong DvdControllerGetDiscID(DvdController* m)
	{
		ulong id = 0;
		if (m->Interfaces[1] != 0) DvdNavigator.Of(m->Interfaces[1]).GetDiscID(null, out id);
		return id;
	}
}
