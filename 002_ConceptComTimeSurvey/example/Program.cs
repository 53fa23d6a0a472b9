using System;
using System.Runtime.InteropServices;
using ComHost;
using ConceptComTimeSurvey;

// The host's part: reach the ChangeRilRight provider through the event interface, as a caller does.
class Program
{
    static void Main()
    {
        var info = (ComEventInterfaceAttribute)Attribute.GetCustomAttribute(typeof(__cptTimeSurveyQty_Event), typeof(ComEventInterfaceAttribute));
        var qty = new ConnectionPointContainer(info.SourceInterface);
        var point = qty[info.SourceInterface];
        var events = (__cptTimeSurveyQty_Event)Activator.CreateInstance(info.EventProvider, qty);
        __cptTimeSurveyQty_ChangeRilRightEventHandler a = () => Console.WriteLine("ChangeRilRight: handler A ran");
        __cptTimeSurveyQty_ChangeRilRightEventHandler b = () => Console.WriteLine("ChangeRilRight: handler B ran");
        events.add_ChangeRilRight(a);
        events.add_ChangeRilRight(b);
        Console.WriteLine("raised on {0} sinks", point.Raise("ChangeRilRight"));
        events.remove_ChangeRilRight(a);
        Console.WriteLine("handler A removed, raised on {0} sink", point.Raise("ChangeRilRight"));
        ((IDisposable)events).Dispose();
        Console.WriteLine("disposed, {0} sinks advised, raised on {1}", point.Count, point.Raise("ChangeRilRight"));
    }
}
