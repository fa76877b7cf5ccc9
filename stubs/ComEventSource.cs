// Stand-in for a COM object that raises events: a managed IConnectionPointContainer with one
// IConnectionPoint for each event interface it is given. An event provider finds the point,
// advises its sinks on it, and Raise calls every advised sink through the event interface.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace Stubs
{
    public class ComEventSource : IConnectionPointContainer
    {
        private const int CONNECT_E_NOCONNECTION = unchecked((int)0x80040200);
        private readonly Dictionary<Guid, ComConnectionPoint> m_Points = new Dictionary<Guid, ComConnectionPoint>();

        public ComEventSource(params Type[] eventInterfaces)
        {
            foreach (Type eventInterface in eventInterfaces)
                m_Points[eventInterface.GUID] = new ComConnectionPoint(this, eventInterface);
        }

        public ComConnectionPoint Point(Type eventInterface)
        {
            return m_Points[eventInterface.GUID];
        }

        /// <summary>
        /// Calls the method on every advised sink in the order of advice, through the event
        /// interface, and gives back the arguments as the last sink left them (ref arguments).
        /// </summary>
        public object[] Raise(Type eventInterface, string method, params object[] args)
        {
            ComConnectionPoint point = Point(eventInterface);
            foreach (object sink in new List<object>(point.Sinks.Values))
                eventInterface.GetMethod(method).Invoke(sink, args);
            return args;
        }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            ComConnectionPoint point;
            if (!m_Points.TryGetValue(riid, out point))
                throw new COMException("No such connection point", CONNECT_E_NOCONNECTION);
            ppCP = point;
        }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum)
        {
            throw new NotSupportedException();
        }

        public class ComConnectionPoint : IConnectionPoint
        {
            private readonly ComEventSource m_Container;
            private readonly Type m_EventInterface;
            private int m_LastCookie;

            /// <summary>The advised sinks by cookie.</summary>
            public readonly SortedDictionary<int, object> Sinks = new SortedDictionary<int, object>();

            internal ComConnectionPoint(ComEventSource container, Type eventInterface)
            {
                m_Container = container;
                m_EventInterface = eventInterface;
            }

            public void Advise(object pUnkSink, out int pdwCookie)
            {
                if (!m_EventInterface.IsInstanceOfType(pUnkSink))
                    throw new InvalidCastException("The sink does not implement " + m_EventInterface.Name);
                pdwCookie = ++m_LastCookie;
                Sinks.Add(pdwCookie, pUnkSink);
            }

            public void Unadvise(int dwCookie)
            {
                if (!Sinks.Remove(dwCookie))
                    throw new COMException("No such connection", CONNECT_E_NOCONNECTION);
            }

            public void GetConnectionInterface(out Guid pIID)
            {
                pIID = m_EventInterface.GUID;
            }

            public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC)
            {
                ppCPC = m_Container;
            }

            public void EnumConnections(out IEnumConnections ppEnum)
            {
                throw new NotSupportedException();
            }
        }
    }
}
