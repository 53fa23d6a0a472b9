// Stand-in for the event side of the COM objects (cptTimeSurveyQty, xnTimer, xnDialogs): a connection point
// container with one point per source interface; a point advises and unadvises sinks by cookie and raises
// an event on every advised sink.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace ComHost
{
    public class ConnectionPointContainer : IConnectionPointContainer
    {
        internal const int NoConnection = unchecked((int)0x80040200);
        readonly Dictionary<Guid, ConnectionPoint> points = new Dictionary<Guid, ConnectionPoint>();

        public ConnectionPointContainer(params Type[] sources)
        {
            foreach (var t in sources)
                points[t.GUID] = new ConnectionPoint(this, t);
        }

        public ConnectionPoint this[Type source] => points[source.GUID];

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            ConnectionPoint p;
            if (!points.TryGetValue(riid, out p))
                throw new COMException("No connection point for " + riid, NoConnection);
            ppCP = p;
        }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) => throw new NotImplementedException();
    }

    public class ConnectionPoint : IConnectionPoint
    {
        readonly IConnectionPointContainer container;
        readonly Type source;
        readonly SortedDictionary<int, object> sinks = new SortedDictionary<int, object>();
        int lastCookie;

        internal ConnectionPoint(IConnectionPointContainer container, Type source)
        {
            this.container = container;
            this.source = source;
        }

        public int Count => sinks.Count;

        public void Advise(object pUnkSink, out int pdwCookie)
        {
            if (!source.IsInstanceOfType(pUnkSink))
                throw new COMException("Sink does not implement " + source.Name, unchecked((int)0x80040202));
            pdwCookie = ++lastCookie;
            sinks.Add(pdwCookie, pUnkSink);
        }

        public void Unadvise(int dwCookie)
        {
            if (!sinks.Remove(dwCookie))
                throw new COMException("Unknown cookie " + dwCookie, ConnectionPointContainer.NoConnection);
        }

        public void GetConnectionInterface(out Guid pIID) => pIID = source.GUID;

        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) => ppCPC = container;

        public void EnumConnections(out IEnumConnections ppEnum) => throw new NotImplementedException();

        // Calls the source interface's method, named or given by DispId, on each advised sink in advise order;
        // by-ref arguments come back in args. Returns how many sinks were called.
        public int Raise(object member, params object[] args)
        {
            var m = source.GetMethods().Single(x => x.Name.Equals(member) || member.Equals(x.GetCustomAttribute<DispIdAttribute>()?.Value));
            var called = sinks.Values.ToArray();
            foreach (var sink in called)
            {
                var map = sink.GetType().GetInterfaceMap(source);
                map.TargetMethods[Array.IndexOf(map.InterfaceMethods, m)].Invoke(sink, args);
            }
            return called.Length;
        }
    }
}
