using System;
using System.Threading;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

using System.Collections;

// Helper class containing Source Event Sink  
namespace WelraVan
{
	//----------------------------------------
	sealed internal class __xnDialogs_EventProvider : __xnDialogs_Event, IDisposable
	{
		/// <summary>
		/// Cast from the runtime callable wrapper at construction; Init looks up the event
		/// connection point through it.
		/// </summary>
		private IConnectionPointContainer   m_ConnectionPointContainer;
		/// <summary>
		/// Holds one sink per added handler, of any event kind; it stays null until the first add
		/// and is nulled again when the last sink is removed.
		/// </summary>
		private ArrayList                   m_aEventSinkHelpers;
		private IConnectionPoint            m_ConnectionPoint;
		
		/// <summary>
		/// Looks up the connection point whose IID matches the Guid on the dialog event interface.
		/// It runs lazily from the first add, and again after the last remove has released the
		/// point.
		/// </summary>
		private void  Init()
		{
			IConnectionPoint  tmpConnectionPoint = null;
			Guid   tmpIID = new Guid(0x4A97CA26, 0xC250, 0x4556, 0xB5, 0xE3, 0xCE, 0xD2, 0x99, 0xF4, 0xD4, 0x37);
			m_ConnectionPointContainer.FindConnectionPoint(ref tmpIID, out tmpConnectionPoint);
			m_ConnectionPoint = tmpConnectionPoint;
			m_aEventSinkHelpers = new ArrayList();
		}
		
		/// <summary>
		/// Each added handler gets its own sink and its own Advise, so the same handler added twice
		/// is called twice and needs two removes.
		/// </summary>
		public void add_WMCommand (__xnDialogs_WMCommandEventHandler handler) 
		{
			// Locks this provider, so adds and removes on any event kind run one at a time.
			Monitor.Enter(this);
			try 
			{
				if (null == m_ConnectionPoint)
					Init();
				
				__xnDialogs_SinkHelper sinkHelper = new __xnDialogs_SinkHelper();
				int                           nCookie = 0;
				// Advise runs before the sink enters the list; if it throws, nothing is recorded.
				// The delegate is set only after the cookie, and it is null until then, so a
				// callback that arrives early is ignored.
				m_ConnectionPoint.Advise(sinkHelper, out nCookie);
				sinkHelper.m_dwCookie = nCookie;
				sinkHelper.m_WMCommandDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}
		
		/// <summary>
		/// Removes only the first sink whose delegate equals the handler; a handler that was never
		/// added leaves everything unchanged.
		/// </summary>
		public void remove_WMCommand (__xnDialogs_WMCommandEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null != m_aEventSinkHelpers) 
				{
					int  nCount = m_aEventSinkHelpers.Count;
					for (int n=0; n < nCount; n++)
					{
						__xnDialogs_SinkHelper  sinkHelper = (__xnDialogs_SinkHelper)m_aEventSinkHelpers[n];
						if (sinkHelper.m_WMCommandDelegate != null && sinkHelper.m_WMCommandDelegate.Equals(handler))
						{
							// RemoveAt shifts later entries down, which is safe only because the
							// loop breaks right after.
							m_aEventSinkHelpers.RemoveAt(n);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							// nCount was taken before RemoveAt, so a value of 1 means the list is
							// now empty. The connection point is then released and Init will fetch
							// it again on the next add.
							if (nCount <= 1)
							{
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint   = null;
								m_aEventSinkHelpers = null;
								
							}
							break;
						}
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void add_InitDialog (__xnDialogs_InitDialogEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null == m_ConnectionPoint)
					Init();
				
				__xnDialogs_SinkHelper sinkHelper = new __xnDialogs_SinkHelper();
				int                           nCookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out nCookie);
				sinkHelper.m_dwCookie = nCookie;
				sinkHelper.m_InitDialogDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}
		
		public void remove_InitDialog (__xnDialogs_InitDialogEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null != m_aEventSinkHelpers) 
				{
					int  nCount = m_aEventSinkHelpers.Count;
					for (int n=0; n < nCount; n++)
					{
						__xnDialogs_SinkHelper  sinkHelper = (__xnDialogs_SinkHelper)m_aEventSinkHelpers[n];
						if (sinkHelper.m_InitDialogDelegate != null && sinkHelper.m_InitDialogDelegate.Equals(handler))
						{
							m_aEventSinkHelpers.RemoveAt(n);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							if (nCount <= 1)
							{
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint   = null;
								m_aEventSinkHelpers = null;
								
							}
							break;
						}
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void add_FileChange (__xnDialogs_FileChangeEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null == m_ConnectionPoint)
					Init();
				
				__xnDialogs_SinkHelper sinkHelper = new __xnDialogs_SinkHelper();
				int                           nCookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out nCookie);
				sinkHelper.m_dwCookie = nCookie;
				sinkHelper.m_FileChangeDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}
		
		public void remove_FileChange (__xnDialogs_FileChangeEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null != m_aEventSinkHelpers) 
				{
					int  nCount = m_aEventSinkHelpers.Count;
					for (int n=0; n < nCount; n++)
					{
						__xnDialogs_SinkHelper  sinkHelper = (__xnDialogs_SinkHelper)m_aEventSinkHelpers[n];
						if (sinkHelper.m_FileChangeDelegate != null && sinkHelper.m_FileChangeDelegate.Equals(handler))
						{
							m_aEventSinkHelpers.RemoveAt(n);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							if (nCount <= 1)
							{
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint   = null;
								m_aEventSinkHelpers = null;
								
							}
							break;
						}
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void add_FolderChange (__xnDialogs_FolderChangeEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null == m_ConnectionPoint)
					Init();
				
				__xnDialogs_SinkHelper sinkHelper = new __xnDialogs_SinkHelper();
				int                           nCookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out nCookie);
				sinkHelper.m_dwCookie = nCookie;
				sinkHelper.m_FolderChangeDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}
		
		public void remove_FolderChange (__xnDialogs_FolderChangeEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null != m_aEventSinkHelpers) 
				{
					int  nCount = m_aEventSinkHelpers.Count;
					for (int n=0; n < nCount; n++)
					{
						__xnDialogs_SinkHelper  sinkHelper = (__xnDialogs_SinkHelper)m_aEventSinkHelpers[n];
						if (sinkHelper.m_FolderChangeDelegate != null && sinkHelper.m_FolderChangeDelegate.Equals(handler))
						{
							m_aEventSinkHelpers.RemoveAt(n);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							if (nCount <= 1)
							{
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint   = null;
								m_aEventSinkHelpers = null;
								
							}
							break;
						}
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void add_DialogOK (__xnDialogs_DialogOKEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null == m_ConnectionPoint)
					Init();
				
				__xnDialogs_SinkHelper sinkHelper = new __xnDialogs_SinkHelper();
				int                           nCookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out nCookie);
				sinkHelper.m_dwCookie = nCookie;
				sinkHelper.m_DialogOKDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}
		
		public void remove_DialogOK (__xnDialogs_DialogOKEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null != m_aEventSinkHelpers) 
				{
					int  nCount = m_aEventSinkHelpers.Count;
					for (int n=0; n < nCount; n++)
					{
						__xnDialogs_SinkHelper  sinkHelper = (__xnDialogs_SinkHelper)m_aEventSinkHelpers[n];
						if (sinkHelper.m_DialogOKDelegate != null && sinkHelper.m_DialogOKDelegate.Equals(handler))
						{
							m_aEventSinkHelpers.RemoveAt(n);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							if (nCount <= 1)
							{
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint   = null;
								m_aEventSinkHelpers = null;
								
							}
							break;
						}
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void add_TypeChange (__xnDialogs_TypeChangeEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null == m_ConnectionPoint)
					Init();
				
				__xnDialogs_SinkHelper sinkHelper = new __xnDialogs_SinkHelper();
				int                           nCookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out nCookie);
				sinkHelper.m_dwCookie = nCookie;
				sinkHelper.m_TypeChangeDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}
		
		public void remove_TypeChange (__xnDialogs_TypeChangeEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null != m_aEventSinkHelpers) 
				{
					int  nCount = m_aEventSinkHelpers.Count;
					for (int n=0; n < nCount; n++)
					{
						__xnDialogs_SinkHelper  sinkHelper = (__xnDialogs_SinkHelper)m_aEventSinkHelpers[n];
						if (sinkHelper.m_TypeChangeDelegate != null && sinkHelper.m_TypeChangeDelegate.Equals(handler))
						{
							m_aEventSinkHelpers.RemoveAt(n);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							if (nCount <= 1)
							{
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint   = null;
								m_aEventSinkHelpers = null;
								
							}
							break;
						}
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void add_DialogClose (__xnDialogs_DialogCloseEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null == m_ConnectionPoint)
					Init();
				
				__xnDialogs_SinkHelper sinkHelper = new __xnDialogs_SinkHelper();
				int                           nCookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out nCookie);
				sinkHelper.m_dwCookie = nCookie;
				sinkHelper.m_DialogCloseDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}
		
		public void remove_DialogClose (__xnDialogs_DialogCloseEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null != m_aEventSinkHelpers) 
				{
					int  nCount = m_aEventSinkHelpers.Count;
					for (int n=0; n < nCount; n++)
					{
						__xnDialogs_SinkHelper  sinkHelper = (__xnDialogs_SinkHelper)m_aEventSinkHelpers[n];
						if (sinkHelper.m_DialogCloseDelegate != null && sinkHelper.m_DialogCloseDelegate.Equals(handler))
						{
							m_aEventSinkHelpers.RemoveAt(n);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							if (nCount <= 1)
							{
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint   = null;
								m_aEventSinkHelpers = null;
								
							}
							break;
						}
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		
		public __xnDialogs_EventProvider(Object RCWObject)
		{
			m_ConnectionPointContainer = (IConnectionPointContainer)RCWObject;
		}
		
		/// <summary>
		/// Suppresses finalization only; sinks stay advised until their handlers are removed.
		/// </summary>
		public void Dispose()
		{
			GC.SuppressFinalize(this);
		}
	}
	
	//------------------------------------------------------------
	[TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]
	sealed public class __xnTimer_SinkHelper : __xnTimer
	{
		public int                                  m_dwCookie;
		
		public __xnTimer_OnTimerEventHandler    m_OnTimerDelegate;
		
		public void OnTimer() 
		{ 
			if (null != m_OnTimerDelegate) m_OnTimerDelegate();
			return;
		}
		
		internal __xnTimer_SinkHelper() 
		{
			m_dwCookie = 0;
			m_OnTimerDelegate = null;
		}
	}
	
	//----------------------------------------
	sealed internal class __xnTimer_EventProvider : __xnTimer_Event, IDisposable
	{
		private IConnectionPointContainer   m_ConnectionPointContainer;
		private ArrayList                   m_aEventSinkHelpers;
		private IConnectionPoint            m_ConnectionPoint;
		
		/// <summary>
		/// Same lazy lookup as the dialog provider, using the IID of the timer event interface.
		/// </summary>
		private void  Init()
		{
			IConnectionPoint  tmpConnectionPoint = null;
			Guid   tmpIID = new Guid(0xAF89B68F, 0x0D6C, 0x45EA, 0xA7, 0xB8, 0xBD, 0xB6, 0x81, 0x58, 0xAD, 0xD0);
			m_ConnectionPointContainer.FindConnectionPoint(ref tmpIID, out tmpConnectionPoint);
			m_ConnectionPoint = tmpConnectionPoint;
			m_aEventSinkHelpers = new ArrayList();
		}
		
		/// <summary>
		/// One sink and one Advise for every add, guarded by a lock on this provider.
		/// </summary>
		public void add_OnTimer (__xnTimer_OnTimerEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null == m_ConnectionPoint)
					Init();
				
				__xnTimer_SinkHelper sinkHelper = new __xnTimer_SinkHelper();
				int                           nCookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out nCookie);
				sinkHelper.m_dwCookie = nCookie;
				sinkHelper.m_OnTimerDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}
		
		/// <summary>
		/// Only the first matching sink is unadvised. When that sink was the last one, the
		/// connection point is released and the list is nulled.
		/// </summary>
		public void remove_OnTimer (__xnTimer_OnTimerEventHandler handler) 
		{
			Monitor.Enter(this);
			try 
			{
				if (null != m_aEventSinkHelpers) 
				{
					int  nCount = m_aEventSinkHelpers.Count;
					for (int n=0; n < nCount; n++)
					{
						__xnTimer_SinkHelper  sinkHelper = (__xnTimer_SinkHelper)m_aEventSinkHelpers[n];
						if (sinkHelper.m_OnTimerDelegate != null && sinkHelper.m_OnTimerDelegate.Equals(handler))
						{
							m_aEventSinkHelpers.RemoveAt(n);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							if (nCount <= 1)
							{
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint   = null;
								m_aEventSinkHelpers = null;
								
							}
							break;
						}
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		
		public __xnTimer_EventProvider(Object RCWObject)
		{
			m_ConnectionPointContainer = (IConnectionPointContainer)RCWObject;
		}
		
		public void Dispose()
		{
			GC.SuppressFinalize(this);
		}
	}
	
}
