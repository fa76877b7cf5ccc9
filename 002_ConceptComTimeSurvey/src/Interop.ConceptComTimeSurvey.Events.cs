namespace ConceptComTimeSurvey
{
    using System;
    using System.Runtime.InteropServices;
    using System.Threading;

    /// <summary>
    /// This is the event interface of cptTimeSurveyQty. The runtime finds the provider through the
    /// ComEventInterface attribute; the provider's add_ and remove_ methods implement it.
    /// </summary>
    [ComEventInterface(typeof(__cptTimeSurveyQty), typeof(__cptTimeSurveyQty_EventProvider)), ComVisible(false), TypeLibType(TypeLibTypeFlags.FHidden)]
    public interface __cptTimeSurveyQty_Event
    {
        void add_ChangeRilRight(__cptTimeSurveyQty_ChangeRilRightEventHandler handler);
        void remove_ChangeRilRight(__cptTimeSurveyQty_ChangeRilRightEventHandler handler);
    }

    internal sealed partial class __cptTimeSurveyQty_EventProvider
    {
        /// <summary>
        /// This unadvises every sink still in the list and releases the connection point. Nothing
        /// is thrown out of it, since it runs from Dispose.
        /// </summary>
        public void Finalize()
        {
            Monitor.Enter(this);
            try
            {
                if (this.m_ConnectionPoint != null)
                {
                    foreach (__cptTimeSurveyQty_SinkHelper helper in this.m_aEventSinkHelpers)
                    {
                        this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                    }
                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                Monitor.Exit(this);
            }
        }
    }

    [ComImport, Guid("CBEBCBFA-1C91-4058-A104-761E4137C7BC")]
    public interface cptTimeSurveyErrs : _cptTimeSurveyErrs
    {
    }

    [ComImport, Guid("414F1BF9-25D2-4E0E-96EF-2B70B774F828")]
    public interface cptTimeSurveyObj : _cptTimeSurveyObj
    {
    }

    [ComImport, Guid("8B952AFD-E5FF-4958-8D8D-F9B68B7947D1")]
    public interface cptTimeSurveyDets : _cptTimeSurveyDets
    {
    }

    public enum xn_eTimeSurveyProductionSheets
    {
    }

    public enum xn_eWriteAndCheckRollBacks
    {
        eRollBackOnError
    }

    public enum xn_eTimeSurveyModes
    {
        eSurveyModeProduction
    }
}
