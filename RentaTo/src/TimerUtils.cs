/*
 * Thin wrapper over System.Threading.Timer that runs a TimerCallbackFunc either every interval
 * milliseconds or once after it; each Start variant creates a timer only when none exists, so a
 * new schedule needs Dispose first.
 */
using System;
using System.Threading;

namespace RentaTo
{
    public class TimerUtils
    {
        Timer timer;    //system timer
        int interval;   //set by constructor

        public TimerUtils(int interval)
        {
            this.interval = interval;
        }

        public void Start(TimerCallbackFunc func)
        {
            if (func == null || interval < 0)
            {
                throw new ArgumentException("Timer funcion pointer is null or interval < 0");
            }

            if (timer == null)
            {
                // Due time and period are both interval; with interval 0 the callback runs at once
                // and, since a zero period disables repetition, runs only that once.
                timer = new Timer(new TimerCallback(func), null, interval, interval);    //set it as periodic
            }
        }


        public void Start(TimerCallbackFunc func, Object o)
        {
            if (func == null || interval < 0)
            {
                throw new ArgumentException("Timer funcion pointer is null or interval < 0");
            }

            if (timer == null)
            {
                // Same as Start(func), but o is passed to every callback as its state argument.
                timer = new Timer(new TimerCallback(func), o, interval, interval);    //set it as periodic
            }
        }



        public void StartNoPeriodic(TimerCallbackFunc func)
        {
            if (func == null || interval < 0)
            {
                throw new ArgumentException("Timer funcion pointer is null or interval < 0");
            }

            if (timer == null)
            {
                // A period of Timeout.Infinite fires the callback once after the interval.
                timer = new Timer(new TimerCallback(func), null, interval, Timeout.Infinite);    //fire only once
            }
        }

        public void Dispose()
        {
            if (timer != null)
            {
                // Clearing the field lets a later Start create a fresh timer.
                timer.Dispose();
                timer = null;
            }
        }
    }
}
