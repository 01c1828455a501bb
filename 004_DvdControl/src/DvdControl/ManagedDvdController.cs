/*
 * Wraps a native DVD controller allocated on the unmanaged heap and forwards each call to Module
 * functions, skipping them when the pointer is null. __dtor runs the native destructor, frees the
 * memory and clears the pointer.
 */
using System;
using System.Runtime.InteropServices;

namespace DvdControl;

public partial class ManagedDvdController
{
	private unsafe DvdController* m_pDvdController;

	public unsafe ManagedDvdController()
	{
		DvdController* ptr = (DvdController*)Module.@new(536u);
		bool constructed = false;
		DvdController* controller;
		try
		{
			if (ptr != null)
			{
				controller = Module.DvdControllerConstruct(ptr);
				constructed = true;
			}
			else
			{
				controller = null;
				constructed = true;
			}
		}
		finally
		{
			// If the native constructor throws, the raw allocation is released here.
			if (!constructed)
			{
				Module.delete(ptr);
			}
		}
		m_pDvdController = controller;
	}

	public unsafe int InitializeInterfaces()
	{
		if (m_pDvdController != null)
		{
			return Module.DvdControllerInitializeInterfaces(m_pDvdController);
		}
		return int.MaxValue;
	}

	public unsafe void ReleaseInterfaces()
	{
		if (m_pDvdController != null)
		{
			Module.DvdControllerReleaseInterfaces(m_pDvdController);
		}
	}

	public unsafe long GetDiscID()
	{
		if (m_pDvdController != null)
		{
			return (long)Module.DvdControllerGetDiscID(m_pDvdController);
		}
		return 0L;
	}

	public unsafe void SetDvdDrive(string path)
	{
		if (m_pDvdController != null)
		{
			// The path is copied to an ANSI buffer, which the native setter converts into wide
			// characters.
			Module.DvdControllerSetDvdPath(m_pDvdController, (sbyte*)Marshal.StringToHGlobalAnsi(path).ToPointer());
		}
	}

	public void __dtor()
	{
		GC.SuppressFinalize(this);
		// Clearing the pointer turns a repeated call into a no-op.
		unsafe { if (m_pDvdController != null) Module.DvdControllerDeletingDestruct(m_pDvdController, 1u); m_pDvdController = null; }
	}
}
