using System;

namespace Type_Parameter_Overrider
{
    /// <summary>
    /// Carries the result of an external-event request back to the form's callbacks
    /// (Element[4], List&lt;Element&gt; or int[2]).
    /// </summary>
    public class EventObject : EventArgs
    {
        public EventObject(object obj)
        {
            Object = obj;
        }

        public object Object { get; }
    }
}
