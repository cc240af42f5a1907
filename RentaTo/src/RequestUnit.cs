/*
 * Pairs a Thread with a WebRequestBase in two public fields, stored exactly as passed.
 */
using System.Threading;

namespace RentaTo
{
    public class RequestUnit
    {
        public Thread thread;
        public WebRequestBase request;

        public RequestUnit(Thread thread, WebRequestBase request)
        {
            this.thread = thread;
            this.request = request;
        }
    }
}
