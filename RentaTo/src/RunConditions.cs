using System;

namespace RentaTo
{
    //This class defines the configuration profile for a run
    [Serializable]
    public class RunConditions
    {
        /// <summary>
        /// Public constants with no use in this class.
        /// </summary>
        public const int MAX_RPS_QUEUE_LEN = 5;
        public const int RPS_INTERVAL = 2;  //Two seconds
        //Number of threads to execute the test
        public int m_iThreads;
        //Number of iterations that test need to be executed
        public int m_iIterations;
        //Number of miliseconds to wait before executing each thread
        //0 or negative to run all the threads concurrently
        public int m_iThreadStartDelay;
        //True if to run the test in a certain duration until aborted
        public bool m_bRunDuration;
        //Log the total bytes that send and recieve
        public bool m_bIsDataLen;

        //Parameter for cart
        public int m_iRandFrom;
        public int m_iRandTo;

        /// <summary>
        /// This block is set through the constructor except for the batch lists, the batch flags
        /// and the cart fields already above.
        /// </summary>
        public int iDelayStart;     //0 not specified, !0 delay <iDelayStart> before start execution of all the threads
        public int iLogResults;     // !0 Log results.
        public int iEmailInHour;    // This flag indicates that the email module wants to collect 3Hrs pef report, 6Hrs report, Daily and Nightly report.
        public String emailAddress;
        /// <summary>
        /// The batch flags and command arrays are not set by the constructor and stay false or null
        /// until assigned directly.
        /// </summary>
        public bool bBatchOnStart;
        public String[] batchOnStart;
        public bool bBatchOnStop;
        public String[] batchOnStop;
        public String note;

        public RunConditions(int iThreads, 
                             int iIterations, 
                             int iThreadStartDelay,
                             bool bRunDuration, 
                             bool bIsDataLen, 
                             int iRandFrom, 
                             int iRandTo,
                             int iDelayStart,
                             int iLogResults,
                             int iEmailInHour,
                             string emailAddress,
                             string note)
        {
            m_iThreads = iThreads;
            m_iIterations = iIterations;
            m_iThreadStartDelay = iThreadStartDelay;
            m_bRunDuration = bRunDuration;
            m_bIsDataLen = bIsDataLen;
            m_iRandFrom = iRandFrom;
            m_iRandTo = iRandTo;

            this.iDelayStart = iDelayStart;
            this.iLogResults = iLogResults;
            this.iEmailInHour = iEmailInHour;
            this.emailAddress = emailAddress;
            this.note = note;
        }

        /// <summary>
        /// Scales the stored rps down by ten; for example, a stored 250 gives 25.0.
        /// </summary>
        public static float GetRPS(PerfData data) {
            return data.rps/10.0f;
        }
    }
}
