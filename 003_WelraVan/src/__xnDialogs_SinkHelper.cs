using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;


// Helper class containing Source Event Sink  
namespace WelraVan
{
	/// <summary>
	/// Sink object handed to the component's connection point; it implements the dispatch event
	/// interface so the component can call back into managed code. Each instance carries at most
	/// one handler, set by the provider.
	/// </summary>
	[TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]
	sealed public class __xnDialogs_SinkHelper : __xnDialogs
	{
		
		/// <summary>
		/// Cookie returned by Advise for this sink; Unadvise needs the same value to detach it.
		/// </summary>
		public int                                  m_dwCookie;
		
		public __xnDialogs_WMCommandEventHandler    m_WMCommandDelegate;
		public __xnDialogs_InitDialogEventHandler    m_InitDialogDelegate;
		public __xnDialogs_FileChangeEventHandler    m_FileChangeDelegate;
		public __xnDialogs_FolderChangeEventHandler    m_FolderChangeDelegate;
		public __xnDialogs_DialogOKEventHandler    m_DialogOKDelegate;
		public __xnDialogs_TypeChangeEventHandler    m_TypeChangeDelegate;
		public __xnDialogs_DialogCloseEventHandler    m_DialogCloseDelegate;
		
		/// <summary>
		/// Every callback does nothing when its delegate is null, because each sink sets just one
		/// of the seven delegates.
		/// </summary>
		public void WMCommand(System.Int32 hDlg, ref System.Int32 wParam, ref System.Int32 lParam) 
		{ 
			if (null != m_WMCommandDelegate) m_WMCommandDelegate(hDlg, ref wParam, ref lParam);
			return;
		}
		public void InitDialog(System.Int32 hDlg) 
		{ 
			if (null != m_InitDialogDelegate) m_InitDialogDelegate(hDlg);
			return;
		}
		public void FileChange(System.Int32 hDlg) 
		{ 
			if (null != m_FileChangeDelegate) m_FileChangeDelegate(hDlg);
			return;
		}
		public void FolderChange(System.Int32 hDlg) 
		{ 
			if (null != m_FolderChangeDelegate) m_FolderChangeDelegate(hDlg);
			return;
		}
		/// <summary>
		/// The ref flag goes back to the component, so a handler that changes it alters what the
		/// component sees after OK.
		/// </summary>
		public void DialogOK(ref System.Boolean bCancel) 
		{ 
			if (null != m_DialogOKDelegate) m_DialogOKDelegate(ref bCancel);
			return;
		}
		public void TypeChange(System.Int32 hDlg) 
		{ 
			if (null != m_TypeChangeDelegate) m_TypeChangeDelegate(hDlg);
			return;
		}
		public void DialogClose()
		{ 
			if (null != m_DialogCloseDelegate) m_DialogCloseDelegate();
			return;
		}
		
		internal __xnDialogs_SinkHelper()
		{
			m_dwCookie = 0;
			m_WMCommandDelegate = null;
			m_InitDialogDelegate = null;
			m_FileChangeDelegate = null;
			m_FolderChangeDelegate = null;
			m_DialogOKDelegate = null;
			m_TypeChangeDelegate = null;
			m_DialogCloseDelegate = null;
		}
	}
}
