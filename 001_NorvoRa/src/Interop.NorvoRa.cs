/*
 * Declares the COM interop surface of an error-handling component: a dispatch source interface
 * whose single OnError call is raised by the COM object, the coclass and its interfaces, two
 * enums, and an event provider that wires .NET handlers to that source. Adding an OnError handler
 * on the provider finds the connection point lazily, creates one sink per handler and advises it
 * with the COM object. The COM object then calls OnError on the sink, which forwards the arguments
 * to the stored delegate. Removing a handler unadvises its sink, and removing the last one
 * releases the connection point so the next add starts over.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace NorvoRa
{
	/// <summary>
	/// Sink object handed to IConnectionPoint.Advise; the COM object calls its OnError through the
	/// __xnErrors dispatch interface.
	/// </summary>
	[ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
	public sealed class __xnErrors_SinkHelper : __xnErrors
	{
		/// <summary>
		/// Handler this sink forwards to; the provider sets it right after Advise succeeds.
		/// </summary>
		public __xnErrors_OnErrorEventHandler m_OnErrorDelegate;
		/// <summary>
		/// Cookie returned by Advise, kept so the provider can pass it to Unadvise when this
		/// handler is removed.
		/// </summary>
		public int m_dwCookie;

		public void OnError(int ErrNumber, string ErrDescription, string ErrSource, string ErrHelpFile, int ErrHelpContext, int LastDllError)
		{
			// A call that arrives while no delegate is set is dropped instead of throwing a
			// NullReferenceException back into COM.
			if (m_OnErrorDelegate != null)
			{
				m_OnErrorDelegate(ErrNumber, ErrDescription, ErrSource, ErrHelpFile, ErrHelpContext, LastDllError);
			}
		}

		internal __xnErrors_SinkHelper()
		{
			m_dwCookie = 0;
			m_OnErrorDelegate = null;
		}
	}

	internal sealed partial class __xnErrors_EventProvider : __xnErrors_Event, IDisposable
	{
		/// <summary>
		/// Set once by the constructor; Init asks it for the connection point each time the point
		/// has been released.
		/// </summary>
		private IConnectionPointContainer m_ConnectionPointContainer;
		/// <summary>
		/// One sink per added handler, in add order; null before the first add and after the last
		/// remove.
		/// </summary>
		private ArrayList m_aEventSinkHelpers;
		/// <summary>
		/// Null means not connected: it is null initially and reset to null when the last handler
		/// is removed.
		/// </summary>
		private IConnectionPoint m_ConnectionPoint;

		private void Init()
		{
			IConnectionPoint connectionPoint = null;
			// Same GUID as the __xnErrors interface, so the connection point found is the one that
			// calls __xnErrors.OnError.
			Guid eventsId = new Guid("5EB68194-ECBF-4F21-B1FF-4E3E9AEFEE6C");
			m_ConnectionPointContainer.FindConnectionPoint(ref eventsId, out connectionPoint);
			m_ConnectionPoint = connectionPoint;
			m_aEventSinkHelpers = new ArrayList();
		}

		public event __xnErrors_OnErrorEventHandler OnError
		{
			add
			{
				// Add and remove both lock this provider, so the connection point and sink list
				// are never changed by two threads at once.
				lock (this)
				{
					if (m_ConnectionPoint == null)
					{
						Init();
					}
					__xnErrors_SinkHelper sinkHelper = new __xnErrors_SinkHelper();
					int cookie = 0;
					// Advise registers the sink and returns the cookie; if it throws, the sink is
					// never added to the list.
					m_ConnectionPoint.Advise(sinkHelper, out cookie);
					sinkHelper.m_dwCookie = cookie;
					sinkHelper.m_OnErrorDelegate = value;
					m_aEventSinkHelpers.Add(sinkHelper);
				}
			}
			remove
			{
				lock (this)
				{
					// Removing before any add, or after the last handler was removed, does
					// nothing.
					if (m_aEventSinkHelpers == null)
					{
						return;
					}
					int count = m_aEventSinkHelpers.Count;
					for (int index = 0; index < count; index++)
					{
						__xnErrors_SinkHelper sinkHelper = (__xnErrors_SinkHelper)m_aEventSinkHelpers[index];
						// Delegate equality compares target and method, so the same handler added
						// twice has two sinks and each remove unadvises only the first match.
						if (sinkHelper.m_OnErrorDelegate != null && sinkHelper.m_OnErrorDelegate.Equals(value))
						{
							m_aEventSinkHelpers.RemoveAt(index);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							// count was read before RemoveAt, so this is true only when the
							// removed sink was the last one: with one handler count is 1 and the
							// point is released; with two, count is 2 and the remaining sink stays
							// advised.
							if (count <= 1)
							{
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
							}
							break;
						}
					}
				}
			}
		}

		/// <summary>
		/// The argument must implement IConnectionPointContainer or the cast throws
		/// InvalidCastException here rather than on the first add.
		/// </summary>
		public __xnErrors_EventProvider(object connectionPointContainer)
		{
			m_ConnectionPointContainer = (IConnectionPointContainer)connectionPointContainer;
		}

		public void Dispose()
		{
			Finalize();
			GC.SuppressFinalize(this);
		}
	}

	/// <summary>
	/// Source interface called through IDispatch; calls are matched by DispId, not by method
	/// position.
	/// </summary>
	[ComImport, TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("5EB68194-ECBF-4F21-B1FF-4E3E9AEFEE6C")]
	public interface __xnErrors
	{
		/// <summary>
		/// PreserveSig keeps the HRESULT as returned instead of turning failures into exceptions.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(1)]
		void OnError([In] int ErrNumber, [In][MarshalAs(UnmanagedType.BStr)] string ErrDescription, [In][MarshalAs(UnmanagedType.BStr)] string ErrSource, [In][MarshalAs(UnmanagedType.BStr)] string ErrHelpFile, [In] int ErrHelpContext, [In] int LastDllError);
	}

	/// <summary>
	/// Signature mirrors __xnErrors.OnError so the sink can pass its six arguments straight
	/// through.
	/// </summary>
	[ComVisible(false)]
	public delegate void __xnErrors_OnErrorEventHandler([In] int ErrNumber, [In][MarshalAs(UnmanagedType.BStr)] string ErrDescription, [In][MarshalAs(UnmanagedType.BStr)] string ErrSource, [In][MarshalAs(UnmanagedType.BStr)] string ErrHelpFile, [In] int ErrHelpContext, [In] int LastDllError);

	/// <summary>
	/// Dual interface of the coclass; each member's DispId must equal the one on xnErrorsClass so
	/// late-bound calls reach the same member.
	/// </summary>
	[ComImport, TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable), Guid("D7D7B9A5-96B1-496F-925D-F306E97246B9")]
	public interface _xnErrors
	{
		[MethodImpl(MethodImplOptions.InternalCall), DispId(1610809360)]
		[return: MarshalAs(UnmanagedType.BStr)]
		string WhoCreatedMe();
		/// <summary>
		/// bCustom defaults to false when callers omit it.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall), DispId(1610809361)]
		eErrorsManagement Monitoring([In][MarshalAs(UnmanagedType.Interface)] VBA.ErrObject objError, [In][MarshalAs(UnmanagedType.IDispatch)] object objApp, [In][MarshalAs(UnmanagedType.BStr)] string sModuleName, [In][MarshalAs(UnmanagedType.BStr)] string sFunctionName, [In] bool bCustom = false);
		[MethodImpl(MethodImplOptions.InternalCall), DispId(1610809362)]
		void ClearError();
		[MethodImpl(MethodImplOptions.InternalCall), DispId(1610809372)]
		void Finalize();
	}

	/// <summary>
	/// Values are fixed explicitly because they cross the COM boundary as plain integers;
	/// Monitoring returns one of them.
	/// </summary>
	[Guid("0E2E95C2-300D-49E5-A89F-F07D7483BAC5")]
	public enum eErrorsManagement
	{
		iErrResume = 0,
		iErrResumeNext = 1,
		iErrAbort = 2,
		iErrAsk = 3
	}

	/// <summary>
	/// Explicit values, as above, keep the integers seen on both sides of COM aligned.
	/// </summary>
	[Guid("706767ED-E9F6-481D-9812-2C64A4C8E3E2")]
	public enum eErrorsManager
	{
		iErrAutomatic = 0,
		iErrUser = 1,
		iErrCritical = 2,
		iErrOther = 3
	}

	[ComImport, Guid("870F597B-A997-4652-98CF-B81266D0E99F")]
	[ComSourceInterfaces("NorvoRa.__xnErrors\0\0")]
	[TypeLibType(TypeLibTypeFlags.FCanCreate)]
	[ClassInterface(ClassInterfaceType.None)]
	public partial class xnErrorsClass : _xnErrors, xnErrors, __xnErrors_Event
	{
		/// <summary>
		/// Each extern member is dispatched by the runtime to the underlying COM object, so there
		/// is no managed body to change here.
		/// </summary>
		[DispId(1610809360)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string WhoCreatedMe();
		[DispId(1610809361)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern eErrorsManagement Monitoring([In][MarshalAs(UnmanagedType.Interface)] VBA.ErrObject objError, [In][MarshalAs(UnmanagedType.IDispatch)] object objApp, [In][MarshalAs(UnmanagedType.BStr)] string sModuleName, [In][MarshalAs(UnmanagedType.BStr)] string sFunctionName, [In] bool bCustom = false);
		[DispId(1610809362)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void ClearError();
		[DispId(1610809372)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void Finalize();
	}

	/// <summary>
	/// Hidden interface that repeats the methods of _xnErrors with the same DispIds and adds
	/// read/write properties for the error state.
	/// </summary>
	[ComImport, Guid("BC623D0E-C08D-41B2-9067-8463919AA62B"), TypeLibType(TypeLibTypeFlags.FHidden)]
	public interface xnErrors___v0
	{
		[MethodImpl(MethodImplOptions.InternalCall), DispId(1610809360)]
		[return: MarshalAs(UnmanagedType.BStr)]
		string WhoCreatedMe();
		[DispId(1610809361), MethodImpl(MethodImplOptions.InternalCall)]
		eErrorsManagement Monitoring([In][MarshalAs(UnmanagedType.Interface)] VBA.ErrObject objError, [In][MarshalAs(UnmanagedType.IDispatch)] object objApp, [In][MarshalAs(UnmanagedType.BStr)] string sModuleName, [In][MarshalAs(UnmanagedType.BStr)] string sFunctionName, [In] bool bCustom = false);
		[MethodImpl(MethodImplOptions.InternalCall), DispId(1610809362)]
		void ClearError();
		/// <summary>
		/// Each property's getter and setter share one DispId, which IDispatch distinguishes as
		/// property get and put.
		/// </summary>
		[DispId(1745027087)]
		string StepName
		{
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027087)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027087)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}
		[DispId(1745027086)]
		bool ShowDetails
		{
			[DispId(1745027086), MethodImpl(MethodImplOptions.InternalCall)]
			get;
			[DispId(1745027086), MethodImpl(MethodImplOptions.InternalCall)]
			[param: In]
			set;
		}
		[DispId(1745027085)]
		string LogFile
		{
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027085)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027085)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}
		[DispId(1745027084)]
		string ExternalTag
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			[DispId(1745027084), MethodImpl(MethodImplOptions.InternalCall)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027084)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}
		[DispId(1745027083)]
		string CustomText
		{
			[DispId(1745027083), MethodImpl(MethodImplOptions.InternalCall)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027083)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}
		[DispId(1745027082)]
		eErrorsManagement Action
		{
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027082)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027082)]
			[param: In]
			set;
		}
		[DispId(1745027081)]
		int ErrsCount
		{
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027081)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027081)]
			[param: In]
			set;
		}
		[DispId(1745027080)]
		int MaxLogLength
		{
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027080)]
			get;
			[DispId(1745027080), MethodImpl(MethodImplOptions.InternalCall)]
			[param: In]
			set;
		}
		[DispId(1745027079)]
		string ErrDescription
		{
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027079)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027079)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}
		[DispId(1745027078)]
		string ErrHelpFile
		{
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027078)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027078)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}
		[DispId(1745027077)]
		string ErrSource
		{
			[DispId(1745027077), MethodImpl(MethodImplOptions.InternalCall)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027077)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}
		[DispId(1745027076)]
		int ErrHelpContext
		{
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027076)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027076)]
			[param: In]
			set;
		}
		[DispId(1745027075)]
		int ErrLastDllError
		{
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027075)]
			get;
			[DispId(1745027075), MethodImpl(MethodImplOptions.InternalCall)]
			[param: In]
			set;
		}
		[DispId(1745027074)]
		int ErrNumber
		{
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027074)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027074)]
			[param: In]
			set;
		}
		[DispId(1745027073)]
		int ErrLine
		{
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027073)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027073)]
			[param: In]
			set;
		}
		[DispId(1745027072)]
		bool NeverAsk
		{
			[MethodImpl(MethodImplOptions.InternalCall), DispId(1745027072)]
			get;
			[DispId(1745027072), MethodImpl(MethodImplOptions.InternalCall)]
			[param: In]
			set;
		}
		/// <summary>
		/// Shares DispId 1610809372 with the Finalize declared on _xnErrors and xnErrorsClass.
		/// </summary>
		[DispId(1610809372)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Finalize();
	}
}
