using System;
using System.Runtime.InteropServices;


namespace WelraVan
{
	/// <summary>
	/// Event interface of the dialog component. The runtime finds its provider through the
	/// ComEventInterface attribute; the provider's add_ and remove_ methods implement it.
	/// </summary>
	[ComEventInterface(typeof(__xnDialogs), typeof(__xnDialogs_EventProvider)), ComVisible(false), TypeLibType(TypeLibTypeFlags.FHidden)]
	public interface __xnDialogs_Event
	{
		void add_WMCommand(__xnDialogs_WMCommandEventHandler handler);
		void remove_WMCommand(__xnDialogs_WMCommandEventHandler handler);
		void add_InitDialog(__xnDialogs_InitDialogEventHandler handler);
		void remove_InitDialog(__xnDialogs_InitDialogEventHandler handler);
		void add_FileChange(__xnDialogs_FileChangeEventHandler handler);
		void remove_FileChange(__xnDialogs_FileChangeEventHandler handler);
		void add_FolderChange(__xnDialogs_FolderChangeEventHandler handler);
		void remove_FolderChange(__xnDialogs_FolderChangeEventHandler handler);
		void add_DialogOK(__xnDialogs_DialogOKEventHandler handler);
		void remove_DialogOK(__xnDialogs_DialogOKEventHandler handler);
		void add_TypeChange(__xnDialogs_TypeChangeEventHandler handler);
		void remove_TypeChange(__xnDialogs_TypeChangeEventHandler handler);
		void add_DialogClose(__xnDialogs_DialogCloseEventHandler handler);
		void remove_DialogClose(__xnDialogs_DialogCloseEventHandler handler);
	}

	/// <summary>
	/// Event interface of the timer, found by the runtime in the same way.
	/// </summary>
	[ComEventInterface(typeof(__xnTimer), typeof(__xnTimer_EventProvider)), ComVisible(false), TypeLibType(TypeLibTypeFlags.FHidden)]
	public interface __xnTimer_Event
	{
		void add_OnTimer(__xnTimer_OnTimerEventHandler handler);
		void remove_OnTimer(__xnTimer_OnTimerEventHandler handler);
	}
}
