using System;
using System.Runtime.InteropServices;

namespace NorvoRa
{
	/// <summary>
	/// The event interface of xnErrors. The ComEventInterface attribute is how the runtime finds
	/// the provider that turns OnError subscriptions into sinks on the source's connection point.
	/// </summary>
	[ComEventInterface(typeof(__xnErrors), typeof(__xnErrors_EventProvider)), ComVisible(false), TypeLibType(TypeLibTypeFlags.FHidden)]
	public interface __xnErrors_Event
	{
		event __xnErrors_OnErrorEventHandler OnError;
	}

	/// <summary>
	/// The coclass interface: _xnErrors with its events, created as xnErrorsClass.
	/// </summary>
	[ComImport, Guid("D7D7B9A5-96B1-496F-925D-F306E97246B9"), CoClass(typeof(xnErrorsClass))]
	public interface xnErrors : _xnErrors, __xnErrors_Event
	{
	}

	public partial class xnErrorsClass
	{
		public virtual extern event __xnErrors_OnErrorEventHandler OnError;
	}

	internal sealed partial class __xnErrors_EventProvider
	{
		/// <summary>
		/// Unadvises every sink still in the list and releases the connection point. Errors are
		/// swallowed, since this runs from Dispose.
		/// </summary>
		public void Finalize()
		{
			lock (this)
			{
				try
				{
					if (m_ConnectionPoint != null)
					{
						foreach (__xnErrors_SinkHelper sinkHelper in m_aEventSinkHelpers)
						{
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
						}
						Marshal.ReleaseComObject(m_ConnectionPoint);
					}
				}
				catch (Exception)
				{
				}
			}
		}
	}
}
