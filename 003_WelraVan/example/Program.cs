using System;
using System.Runtime.InteropServices;
using ComHost;
using WelraVan;

// The host's part: reach each provider through its event interface, as a caller does.
class Program
{
    static T Provider<T>(out ConnectionPoint point)
    {
        var info = (ComEventInterfaceAttribute)Attribute.GetCustomAttribute(typeof(T), typeof(ComEventInterfaceAttribute));
        var host = new ConnectionPointContainer(info.SourceInterface);
        point = host[info.SourceInterface];
        return (T)Activator.CreateInstance(info.EventProvider, host);
    }

    static void Main()
    {
        var timer = Provider<__xnTimer_Event>(out var tick);
        __xnTimer_OnTimerEventHandler t1 = () => Console.WriteLine("OnTimer: handler 1 ran");
        __xnTimer_OnTimerEventHandler t2 = () => Console.WriteLine("OnTimer: handler 2 ran");
        timer.add_OnTimer(t1);
        timer.add_OnTimer(t2);
        Console.WriteLine("OnTimer raised on {0} sinks", tick.Raise("OnTimer"));
        timer.remove_OnTimer(t1);
        Console.WriteLine("handler 1 removed, OnTimer raised on {0} sink", tick.Raise("OnTimer"));
        ((IDisposable)timer).Dispose();
        Console.WriteLine("timer disposed, {0} sinks advised", tick.Count);

        var dialogs = Provider<__xnDialogs_Event>(out var dialog);
        __xnDialogs_DialogOKEventHandler ok1 = (ref bool cancel) => Console.WriteLine("DialogOK: handler 1 ran, bCancel = {0}", cancel);
        __xnDialogs_DialogOKEventHandler ok2 = (ref bool cancel) => { Console.WriteLine("DialogOK: handler 2 ran, sets bCancel = True"); cancel = true; };
        dialogs.add_DialogOK(ok1);
        dialogs.add_DialogOK(ok2);
        var args = new object[] { false };
        Console.WriteLine("DialogOK raised on {0} sinks, bCancel back to the raiser = {1}", dialog.Raise("DialogOK", args), args[0]);
        dialogs.remove_DialogOK(ok2);
        args[0] = false;
        Console.WriteLine("handler 2 removed, DialogOK raised on {0} sink, bCancel = {1}", dialog.Raise("DialogOK", args), args[0]);
        ((IDisposable)dialogs).Dispose();
        Console.WriteLine("dialogs disposed, {0} sinks advised", dialog.Count);
    }
}
