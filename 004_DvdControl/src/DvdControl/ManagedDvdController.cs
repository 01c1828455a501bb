using System;
using System.Runtime.InteropServices;

namespace DvdControl;

public partial class ManagedDvdController
{
	private unsafe DvdController* m_pDvdController;

	public unsafe ManagedDvdController()
	{
		// 536 bytes covers the 16 header bytes, the 518-byte path buffer and the remaining fields.
		DvdController* ptr = (DvdController*)(void*)Module.@new(536u);
		bool flag = false;
		DvdController* pDvdController_;
		try
		{
			if (ptr != null)
			{
				pDvdController_ = Module.DvdControllerConstruct(ptr);
				flag = true;
			}
			else
			{
				pDvdController_ = null;
				flag = true;
			}
		}
		finally
		{
			// Frees the block only if construction threw before the flag was set.
			if (!flag)
			{
				Module.delete(ptr);
			}
		}
		m_pDvdController = pDvdController_;
	}

	public unsafe int InitializeInterfaces()
	{
		if ((IntPtr)m_pDvdController != (IntPtr)0)
		{
			return Module.DvdControllerInitializeInterfaces(m_pDvdController);
		}
		// int.MaxValue is returned when no native object exists, so callers can tell it apart from
		// a native result.
		return int.MaxValue;
	}

	public unsafe void ReleaseInterfaces()
	{
		if ((IntPtr)m_pDvdController != (IntPtr)0)
		{
			Module.DvdControllerReleaseInterfaces(m_pDvdController);
		}
	}

	public unsafe long GetDiscID()
	{
		if ((IntPtr)m_pDvdController != (IntPtr)0)
		{
			return (long)Module.DvdControllerGetDiscID(m_pDvdController);
		}
		// Zero stands for no disc ID when there is no native object.
		return 0L;
	}

	public unsafe void SetDvdDrive(string path)
	{
		if ((IntPtr)m_pDvdController != (IntPtr)0)
		{
			// The ANSI copy is allocated with HGlobal and is not freed here.
			IntPtr intPtr = Marshal.StringToHGlobalAnsi(path);
			sbyte* pszDvdPath = (sbyte*)intPtr.ToPointer();
			Module.DvdControllerSetDvdPath(m_pDvdController, pszDvdPath);
		}
	}

	public void __dtor()
	{
		GC.SuppressFinalize(this);
		unsafe { if (m_pDvdController != null) Module.DvdControllerDeletingDestruct(m_pDvdController, 1u); m_pDvdController = null; }
	}
}
