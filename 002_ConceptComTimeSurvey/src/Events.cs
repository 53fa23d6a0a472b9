global using System.Runtime.CompilerServices;
namespace ConceptComTimeSurvey {
    using System;
    using System.Runtime.InteropServices;
    
    [ComEventInterface(typeof(__cptTimeSurveyQty), typeof(__cptTimeSurveyQty_EventProvider))]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    public interface __cptTimeSurveyQty_Event {
        
        void add_ChangeRilRight(__cptTimeSurveyQty_ChangeRilRightEventHandler handler);
        
        void remove_ChangeRilRight(__cptTimeSurveyQty_ChangeRilRightEventHandler handler);
    }
    
    internal sealed partial class __cptTimeSurveyQty_EventProvider {
        
        /// <summary>
        /// Unadvises every sink still advised and releases the connection point; like a finalizer it never throws.
        /// </summary>
#pragma warning disable CS0465
        public void Finalize() {
            lock (this) {
                try {
                    if (m_ConnectionPoint != null) {
                        foreach (__cptTimeSurveyQty_SinkHelper sinkHelper in m_aEventSinkHelpers) {
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                        }
                        Marshal.ReleaseComObject(m_ConnectionPoint);
                    }
                }
                catch (Exception) {
                }
            }
        }
    }
    
    [ComImport]
    [Guid("3BAF063E-DBEB-41A0-BB57-BC5F81AF527A")]
    public interface cptTimeSurveyErrs : _cptTimeSurveyErrs {
    }
    
    [ComImport]
    [Guid("1008EE43-A425-4241-A2D7-F526C566C3E6")]
    public interface cptTimeSurveyObj : _cptTimeSurveyObj {
    }
    
    [ComImport]
    [Guid("092787BB-5B6E-428C-9E8B-6490196DBD54")]
    public interface cptTimeSurveyDets : _cptTimeSurveyDets {
    }
    
    public enum xn_eTimeSurveyProductionSheets {
    }
    
    public enum xn_eWriteAndCheckRollBacks {
        eRollBackOnError = 0,
    }
    
    public enum xn_eTimeSurveyModes {
        eSurveyModeProduction = 0,
    }
}
