using System;

namespace RentaTo
{
    /// <summary>
    /// Callback signature with one untyped state argument.
    /// </summary>
    public delegate void TimerCallbackFunc(Object o);
}
