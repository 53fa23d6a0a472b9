using System;
using System.Runtime.InteropServices;
using ComHost;
using ConceptComTimeSurvey;
using Xunit;

public class ChangeRilRightTests
{
    readonly ConnectionPoint point;
    readonly __cptTimeSurveyQty_Event events;
    int a, b;

    public ChangeRilRightTests()
    {
        var info = (ComEventInterfaceAttribute)Attribute.GetCustomAttribute(typeof(__cptTimeSurveyQty_Event), typeof(ComEventInterfaceAttribute));
        var host = new ConnectionPointContainer(info.SourceInterface);
        point = host[info.SourceInterface];
        events = (__cptTimeSurveyQty_Event)Activator.CreateInstance(info.EventProvider, host);
        events.add_ChangeRilRight(A);
        events.add_ChangeRilRight(B);
    }

    void A() => a++;
    void B() => b++;

    [Fact]
    public void ChangeRilRightRunsEveryHandler()
    {
        point.Raise("ChangeRilRight");
        Assert.Equal((1, 1), (a, b));
    }

    [Fact]
    public void RemovingOneOfTwoHandlersDetachesOnlyIt()
    {
        events.remove_ChangeRilRight(A);
        point.Raise("ChangeRilRight");
        Assert.Equal((0, 1, 1), (a, b, point.Count));
    }

    [Fact]
    public void DisposeDetachesEverySink()
    {
        ((IDisposable)events).Dispose();
        point.Raise("ChangeRilRight");
        Assert.Equal((0, 0, 0), (a, b, point.Count));
    }
}
