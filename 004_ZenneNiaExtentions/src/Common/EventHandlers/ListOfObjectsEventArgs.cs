using System;
using System.Collections.Generic;

namespace ZenneNia.Extentions.Common.EventHandlers
{
    /// <summary>
    /// Event data that carries the objects an event is about (e.g. the selected tree node).
    /// </summary>
    public class ListOfObjectsEventArgs : EventArgs
    {
        public List<object> Objects { get; private set; }

        public ListOfObjectsEventArgs(List<object> objects)
        {
            Objects = objects;
        }
    }
}
