using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using ConceptComTimeSurvey;
using NorvoRa;
using Stubs;
using WelraVan;
using Xunit;

public class EventProviderTests
{
    private readonly ComEventSource source = new ComEventSource(typeof(__xnErrors), typeof(__cptTimeSurveyQty), typeof(__xnDialogs), typeof(__xnTimer));
    private readonly List<string> received = new List<string>();

    // What the runtime does for a COM event interface: the provider named by ComEventInterface,
    // created on the source object.
    private static T Provider<T>(ComEventSource source)
    {
        Type providerType = typeof(T).GetCustomAttribute<ComEventInterfaceAttribute>().EventProvider;
        return (T)Activator.CreateInstance(providerType, source);
    }

    private int[] Cookies(Type eventInterface)
    {
        return source.Point(eventInterface).Sinks.Keys.ToArray();
    }

    private void RaiseAndExpect(Type eventInterface, string method, object[] args, params string[] expected)
    {
        received.Clear();
        source.Raise(eventInterface, method, args);
        Assert.Equal(expected, received);
    }

    [Fact]
    public void ErrorsOnErrorReachesEachHandlerUntilItIsRemoved()
    {
        var errors = Provider<__xnErrors_Event>(source);
        __xnErrors_OnErrorEventHandler a = (n, d, s, h, c, l) => received.Add("A " + n + d + s + h + c + l);
        __xnErrors_OnErrorEventHandler b = (n, d, s, h, c, l) => received.Add("B " + n + d + s + h + c + l);
        errors.OnError += a;
        errors.OnError += b;
        RaiseAndExpect(typeof(__xnErrors), "OnError", new object[] { 5, "d", "s", "h", 7, 9 }, "A 5dsh79", "B 5dsh79");

        errors.OnError -= (n, d, s, h, c, l) => { };
        Assert.Equal(new[] { 1, 2 }, Cookies(typeof(__xnErrors)));
        errors.OnError -= a;
        Assert.Equal(new[] { 2 }, Cookies(typeof(__xnErrors)));
        RaiseAndExpect(typeof(__xnErrors), "OnError", new object[] { 6, "", "", "", 0, 0 }, "B 600");
    }

    [Fact]
    public void TimeSurveyChangeRilRightReachesEachHandlerUntilItIsRemoved()
    {
        var survey = Provider<__cptTimeSurveyQty_Event>(source);
        __cptTimeSurveyQty_ChangeRilRightEventHandler a = () => received.Add("A");
        __cptTimeSurveyQty_ChangeRilRightEventHandler b = () => received.Add("B");
        survey.add_ChangeRilRight(a);
        survey.add_ChangeRilRight(b);
        RaiseAndExpect(typeof(__cptTimeSurveyQty), "ChangeRilRight", new object[0], "A", "B");

        survey.remove_ChangeRilRight(() => { });
        Assert.Equal(new[] { 1, 2 }, Cookies(typeof(__cptTimeSurveyQty)));
        survey.remove_ChangeRilRight(a);
        Assert.Equal(new[] { 2 }, Cookies(typeof(__cptTimeSurveyQty)));
        RaiseAndExpect(typeof(__cptTimeSurveyQty), "ChangeRilRight", new object[0], "B");
    }

    [Fact]
    public void DialogsEventsReachTheirHandlersAndDialogOKGivesBackTheFlag()
    {
        var dialogs = Provider<__xnDialogs_Event>(source);
        __xnDialogs_DialogOKEventHandler a = (ref bool cancel) => received.Add("A " + cancel);
        __xnDialogs_DialogOKEventHandler b = (ref bool cancel) => { received.Add("B " + cancel); cancel = true; };
        dialogs.add_DialogOK(a);
        dialogs.add_DialogOK(b);
        dialogs.add_WMCommand((int hDlg, ref int wParam, ref int lParam) => { received.Add("W " + hDlg + wParam + lParam); wParam = 8; });
        object[] ok = { false };
        RaiseAndExpect(typeof(__xnDialogs), "DialogOK", ok, "A False", "B False");
        Assert.Equal(true, ok[0]);
        object[] command = { 1, 2, 3 };
        RaiseAndExpect(typeof(__xnDialogs), "WMCommand", command, "W 123");
        Assert.Equal(8, command[1]);

        dialogs.remove_DialogOK((ref bool cancel) => { });
        dialogs.remove_InitDialog(hDlg => { });
        Assert.Equal(new[] { 1, 2, 3 }, Cookies(typeof(__xnDialogs)));
        dialogs.remove_DialogOK(b);
        Assert.Equal(new[] { 1, 3 }, Cookies(typeof(__xnDialogs)));
        ok[0] = false;
        RaiseAndExpect(typeof(__xnDialogs), "DialogOK", ok, "A False");
        Assert.Equal(false, ok[0]);
    }

    [Fact]
    public void TimerOnTimerReachesEachHandlerUntilItIsRemoved()
    {
        var timer = Provider<__xnTimer_Event>(source);
        __xnTimer_OnTimerEventHandler a = () => received.Add("A");
        __xnTimer_OnTimerEventHandler b = () => received.Add("B");
        timer.add_OnTimer(a);
        timer.add_OnTimer(b);
        RaiseAndExpect(typeof(__xnTimer), "OnTimer", new object[0], "A", "B");

        timer.remove_OnTimer(() => { });
        Assert.Equal(new[] { 1, 2 }, Cookies(typeof(__xnTimer)));
        timer.remove_OnTimer(b);
        Assert.Equal(new[] { 1 }, Cookies(typeof(__xnTimer)));
        RaiseAndExpect(typeof(__xnTimer), "OnTimer", new object[0], "A");
    }

    [Fact]
    public void DisposeUnadvisesEverySinkStillAdvised()
    {
        var errors = Provider<__xnErrors_Event>(source);
        errors.OnError += (n, d, s, h, c, l) => { };
        errors.OnError += (n, d, s, h, c, l) => { };
        var survey = Provider<__cptTimeSurveyQty_Event>(source);
        survey.add_ChangeRilRight(() => { });
        survey.add_ChangeRilRight(() => { });

        ((IDisposable)errors).Dispose();
        ((IDisposable)survey).Dispose();

        Assert.Empty(Cookies(typeof(__xnErrors)));
        Assert.Empty(Cookies(typeof(__cptTimeSurveyQty)));
    }
}
