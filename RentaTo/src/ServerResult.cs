/*
 * Event payloads for server-side progress: ServerComplete marks the end with bIsComplete true,
 * ServerResult carries one request's thread, method, latency, data length and RPS,
 * ServerThreadError carries a message, and ServerThreadComplete adds nothing.
 */
using System;

namespace RentaTo
{
    [Serializable]
    public abstract class ServerResultBase : EventArgs
    {
        /// <summary>
        /// ServerComplete's constructor sets it to true; the other types here leave it false.
        /// </summary>
        public bool bIsComplete;
    }

    [Serializable]
    public class ServerComplete : ServerResultBase
    {
        public ServerComplete()
        {
            bIsComplete = true;
        }
    }

    [Serializable]
    public class ServerThreadComplete : ServerResultBase
    {
    }

    [Serializable]
    public class ServerResult : ServerResultBase
    {
        public string strThreadName;
        public string strMethodName;
        public uint uiLatency;
        public int iDataLen;
        public float iRPS;

        public ServerResult(string threadName, string methodName, uint latency, int dataLen, float RPS)
        {
            strThreadName = threadName;
            strMethodName = methodName;
            uiLatency = latency;
            iDataLen = dataLen;
            iRPS = RPS;
        }
    }

    [Serializable]
    public class ServerThreadError : ServerResultBase
    {
        public string strErrorMessage;
        public ServerThreadError(string err)
        {
            strErrorMessage = err;
        }
    }
}
