using System;
using System.Runtime.InteropServices;
#pragma warning disable CS0465
namespace WelraVan
{
	[ComEventInterface(typeof(__xnTimer), typeof(__xnTimer_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]public interface __xnTimer_Event {
		void add_OnTimer(__xnTimer_OnTimerEventHandler value);
		void remove_OnTimer(__xnTimer_OnTimerEventHandler value);
	}
	[ComEventInterface(typeof(__xnDialogs), typeof(__xnDialogs_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]public interface __xnDialogs_Event {
		void add_WMCommand(__xnDialogs_WMCommandEventHandler value);
		void remove_WMCommand(__xnDialogs_WMCommandEventHandler value);
		void add_InitDialog(__xnDialogs_InitDialogEventHandler value);
		void remove_InitDialog(__xnDialogs_InitDialogEventHandler value);
		void add_FileChange(__xnDialogs_FileChangeEventHandler value);
		void remove_FileChange(__xnDialogs_FileChangeEventHandler value);
		void add_FolderChange(__xnDialogs_FolderChangeEventHandler value);
		void remove_FolderChange(__xnDialogs_FolderChangeEventHandler value);
		void add_DialogOK(__xnDialogs_DialogOKEventHandler value);
		void remove_DialogOK(__xnDialogs_DialogOKEventHandler value);
		void add_TypeChange(__xnDialogs_TypeChangeEventHandler value);
		void remove_TypeChange(__xnDialogs_TypeChangeEventHandler value);
		void add_DialogClose(__xnDialogs_DialogCloseEventHandler value);
		void remove_DialogClose(__xnDialogs_DialogCloseEventHandler value);
	}
	sealed partial class __xnTimer_EventProvider {
		/// <summary>
		/// Unadvises every sink still advised and releases the connection point; like a finalizer it never throws.
		/// </summary>
		public void Finalize()
		{
			lock(this){
				try
				{
					if(m_ConnectionPoint != null)
					{
						foreach(__xnTimer_SinkHelper __xnTimer_Sink in m_aEventSinkHelpers)
						{
							m_ConnectionPoint.Unadvise(__xnTimer_Sink.m_dwCookie);
						}
						Marshal.ReleaseComObject(m_ConnectionPoint);
					}
				}
				catch(Exception)
				{
				}
			}// lock
		}
	}
	sealed partial class __xnDialogs_EventProvider {
		public void Finalize()
		{
			lock(this){
				try
				{
					if(m_ConnectionPoint != null)
					{
						foreach(__xnDialogs_SinkHelper __xnDialogs_Sink in m_aEventSinkHelpers)
						{
							m_ConnectionPoint.Unadvise(__xnDialogs_Sink.m_dwCookie);
						}
						Marshal.ReleaseComObject(m_ConnectionPoint);
					}
				}
				catch(Exception)
				{
				}
			}// lock
		}
	}
}
