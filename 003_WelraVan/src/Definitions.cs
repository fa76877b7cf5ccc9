using System;
using System.Runtime.InteropServices;


namespace WelraVan
{
	//--------------------------------------------------------
	//  Event declarations for "__xnDialogs"
	[ComVisible(false)]
	public delegate void __xnDialogs_WMCommandEventHandler([In] int hDlg, [In, Out] ref int wParam, [In, Out] ref int lParam);

	//  Event declarations for "__xnDialogs"
	[ComVisible(false)]
	public delegate void __xnDialogs_InitDialogEventHandler([In] int hDlg);

	//  Event declarations for "__xnDialogs"
	[ComVisible(false)]
	public delegate void __xnDialogs_FileChangeEventHandler([In] int hDlg);

	//  Event declarations for "__xnDialogs"
	[ComVisible(false)]
	public delegate void __xnDialogs_FolderChangeEventHandler([In] int hDlg);

	//  Event declarations for "__xnDialogs"
	[ComVisible(false)]
	public delegate void __xnDialogs_DialogOKEventHandler([In, Out] ref bool bCancel);

	//  Event declarations for "__xnDialogs"
	[ComVisible(false)]
	public delegate void __xnDialogs_TypeChangeEventHandler([In] int hDlg);

	//  Event declarations for "__xnDialogs"
	[ComVisible(false)]
	public delegate void __xnDialogs_DialogCloseEventHandler();


	/// <summary>
	/// Dispatch event interface of the dialog component. The DispIds must match the component's
	/// type library, because callbacks are dispatched by id and not by name.
	/// </summary>
	[ComImport, Guid("4A97CA26-C250-4556-B5E3-CED299F4D437"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)] 
	public interface __xnDialogs
	{
		[DispId(1)] void WMCommand([In] int hDlg, [In, Out] ref int wParam, [In, Out] ref int lParam);
		[DispId(2)] void InitDialog([In] int hDlg);
		[DispId(3)] void FileChange([In] int hDlg);
		[DispId(4)] void FolderChange([In] int hDlg);
		/// <summary>
		/// bCancel is passed in and out, so the component can read back a value set by the handler.
		/// </summary>
		[DispId(5)] void DialogOK([In, Out] ref bool bCancel);
		[DispId(6)] void TypeChange([In] int hDlg);
		[DispId(7)] void DialogClose();
	}


	//---------------------------
	//  Event declarations for "__xnTimer"
	[ComVisible(false)]
	public delegate void __xnTimer_OnTimerEventHandler();

	/// <summary>
	/// Dispatch event interface of the timer; its Guid is the IID that the timer provider looks up.
	/// </summary>
	[ComImport, Guid("AF89B68F-0D6C-45EA-A7B8-BDB68158ADD0"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)] 
	public interface __xnTimer
	{
		[DispId(1)] void OnTimer();
	}

	[Guid("B814292F-82C8-4284-AD41-8D83917B9EBB")]
	public enum EShowHelpCommands
	{
		/// <summary>
		/// Several names share a value, such as CONTENTS and INDEX at 3 and SETCONTENTS and
		/// SETINDEX at 5, so converting a value back to a name cannot tell these members apart.
		/// </summary>
		HELP_COMMAND = 0x102,
		HELP_CONTENTS = 0x3,
		HELP_CONTEXT = 0x1,
		HELP_CONTEXTPOPUP = 0x8,
		HELP_FORCEFILE = 0x9,
		HELP_HELPONHELP = 0x4,
		HELP_INDEX = 0x3,
		HELP_KEY = 0x101,
		HELP_MULTIKEY = 0x201,
		HELP_PARTIALKEY = 0x105,
		HELP_QUIT = 0x2,
		HELP_SETCONTENTS = 0x5,
		HELP_SETINDEX = 0x5,
		HELP_SETWINPOS = 0x203,
		HELP_FINDER = 0xB,

	}

	[Guid("12F199DD-A8B2-45D6-9DCC-064297188B10")]
	public enum EShowHelpWindowPos
	{
		/// <summary>
		/// MAXIMIZE and SHOWMAXIMIZED are both 3; any code that switches on these values needs just
		/// one case for that pair.
		/// </summary>
		SW_HIDE = 0x0,
		SW_MAXIMIZE = 0x3,
		SW_MINIMIZE = 0x6,
		SW_SHOW = 0x5,
		SW_SHOWMAXIMIZED = 0x3,
		SW_SHOWMINIMIZED = 0x2,
		SW_SHOWMINNOACTIVE = 0x7,
		SW_SHOWNA = 0x8,
		SW_SHOWNOACTIVATE = 0x4,
		SW_SHOWNORMAL = 0x1,

	}
}
