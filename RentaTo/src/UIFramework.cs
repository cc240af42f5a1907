/*
 * Base form whose members expose run settings and accept progress reports: every virtual property
 * returns 0, false or null and every virtual method does nothing, so a subclass overrides only
 * what it displays or controls.
 */
using System;
using System.Windows.Forms;

namespace RentaTo
{
    public class UIFramework : System.Windows.Forms.Form
    {
        public UIFramework()
        {
            
        }
        /// <summary>
        /// This static property and TestCategory both return the same static
        /// PathConfig.m_TestCategories, so reading it needs no form instance.
        /// </summary>
        public static TestCategories StaticTestConfig
        {
            get { return PathConfig.m_TestCategories; }
        }
        public TestCategories TestCategory
        {
            get { return PathConfig.m_TestCategories; }
        }

        public virtual int Iterations
        {
            get { return 0; }
        }

        public virtual int RandFrom
        {
            get { return 0; }
        }

        public virtual int RandTo
        {
            get { return 0; }
        }

        /// <summary>
        /// A plain UIFramework reports false, meaning never aborted.
        /// </summary>
        public virtual bool Aborted
        {
            get { return false; }
        }

        public virtual bool RunIteration
        {
            get { return false; }
        }

        public virtual int DurationInMinutes
        {
            get { return 0; }
        }

        public virtual int ActualRunDurationInMinutes
        {
            get { return 0; }
        }

        public virtual float RPS
        {
            get { return 0; }
        }

        public virtual int Threads
        {
            get { return 0; }
        }

        public virtual bool IsDataLen
        {
            get { return false; }
        }

        public virtual int ThreadStartDelay
        {
            get { return 0; }
        }

        public virtual bool IsUNCConfigFile
        {
            get { return false; }
        }

        public virtual String UNCCondfigFileName
        {
            get { return null; }
        }

        /// <summary>
        /// Returns null unless overridden, so a caller must check the result before reading its
        /// fields.
        /// </summary>
        public virtual RunConditions RunConditions
        {
            get { return null; }
        }

        public virtual void UpdateErrors(String msg)
        {
        }

        public virtual void LogMessage(String msg)
        {
        }

        public virtual void UpdateRequests()
        {
        }

        /// <summary>
        /// Two overloads: one takes the individual request figures, the other a machine name and a
        /// whole ServerResult; both do nothing here.
        /// </summary>
        public virtual void LogRequests(String threadName, uint latency, int dataLen, String methodName)
        {
        }

        public virtual void LogRequests(String strMachineName, ServerResult result)
        {
        }

        public virtual void PostProcessing()
        {
        }

        public virtual void UpdateStatusBar(String msg)
        {
        }

        public virtual void ClearStatusBar()
        {
        }

        /// <summary>
        /// Empty here; a subclass decides what stopping a run does.
        /// </summary>
        public virtual void StopRun()
        {
        }

        public virtual void UpdateNumTestFunctions(int i)
        {
        }
    }
}
