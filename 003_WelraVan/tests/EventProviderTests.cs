using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ComHost;
using WelraVan;
using Xunit;

public class EventProviderTests
{
    readonly List<string> log = new List<string>();

    static T Provider<T>(out ConnectionPoint point)
    {
        var info = (ComEventInterfaceAttribute)Attribute.GetCustomAttribute(typeof(T), typeof(ComEventInterfaceAttribute));
        var host = new ConnectionPointContainer(info.SourceInterface);
        point = host[info.SourceInterface];
        return (T)Activator.CreateInstance(info.EventProvider, host);
    }

    void Tick1() => log.Add("1");
    void Tick2() => log.Add("2");

    [Fact]
    public void OnTimerRunsEveryHandler()
    {
        var timer = Provider<__xnTimer_Event>(out var point);
        timer.add_OnTimer(Tick1);
        timer.add_OnTimer(Tick2);
        Assert.Equal(2, point.Raise("OnTimer"));
        Assert.Equal(new[] { "1", "2" }, log);
    }

    [Fact]
    public void DialogEventsReachTheirHandlersAndByRefArgsGoBack()
    {
        var dialogs = Provider<__xnDialogs_Event>(out var point);
        dialogs.add_WMCommand((int h, ref int w, ref int l) => { log.Add("WMCommand" + h); w = 10; l++; });
        dialogs.add_InitDialog(h => log.Add("InitDialog" + h));
        dialogs.add_FileChange(h => log.Add("FileChange" + h));
        dialogs.add_FolderChange(h => log.Add("FolderChange" + h));
        dialogs.add_DialogOK((ref bool c) => { log.Add("DialogOK" + c); c = true; });
        dialogs.add_TypeChange(h => log.Add("TypeChange" + h));
        dialogs.add_DialogClose(() => log.Add("DialogClose"));
        var wm = new object[] { 7, 1, 2 };
        var ok = new object[] { false };
        point.Raise("WMCommand", wm);
        point.Raise("InitDialog", 7);
        point.Raise("FileChange", 7);
        point.Raise("FolderChange", 7);
        point.Raise("DialogOK", ok);
        point.Raise("TypeChange", 7);
        point.Raise("DialogClose");
        Assert.Equal(new[] { "WMCommand7", "InitDialog7", "FileChange7", "FolderChange7", "DialogOKFalse", "TypeChange7", "DialogClose" }, log);
        Assert.Equal(new object[] { 7, 10, 3, true }, new[] { wm[0], wm[1], wm[2], ok[0] });
    }

    [Fact]
    public void RemovingOneOfTwoHandlersDetachesOnlyIt()
    {
        var timer = Provider<__xnTimer_Event>(out var point);
        timer.add_OnTimer(Tick1);
        timer.add_OnTimer(Tick2);
        timer.remove_OnTimer(Tick1);
        Assert.Equal(1, point.Raise("OnTimer"));
        Assert.Equal(new[] { "2" }, log);
    }

    [Fact]
    public void DisposeDetachesEverySink()
    {
        var dialogs = Provider<__xnDialogs_Event>(out var point);
        dialogs.add_InitDialog(h => log.Add("InitDialog"));
        dialogs.add_DialogClose(() => log.Add("DialogClose"));
        ((IDisposable)dialogs).Dispose();
        Assert.Equal(0, point.Raise("InitDialog", 1) + point.Raise("DialogClose") + point.Count);
        Assert.Empty(log);
    }
}
