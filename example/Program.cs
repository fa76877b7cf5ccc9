// Does the runtime's part for the four event interfaces: takes each provider from the
// ComEventInterface attribute, creates it on a stand-in event source, adds two handlers, raises,
// removes one handler and raises again.
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using ConceptComTimeSurvey;
using NorvoRa;
using Stubs;
using WelraVan;

static class Program
{
    static T Provider<T>(ComEventSource source)
    {
        Type providerType = typeof(T).GetCustomAttribute<ComEventInterfaceAttribute>().EventProvider;
        return (T)Activator.CreateInstance(providerType, source);
    }

    static void Main()
    {
        var source = new ComEventSource(typeof(__xnErrors), typeof(__cptTimeSurveyQty), typeof(__xnDialogs), typeof(__xnTimer));

        Console.WriteLine("xnErrors.OnError");
        var errors = Provider<__xnErrors_Event>(source);
        __xnErrors_OnErrorEventHandler errorsA = (n, d, s, h, c, l) => Console.WriteLine("  A got " + n + " " + d + " " + s);
        __xnErrors_OnErrorEventHandler errorsB = (n, d, s, h, c, l) => Console.WriteLine("  B got " + n + " " + d + " " + s);
        errors.OnError += errorsA;
        errors.OnError += errorsB;
        source.Raise(typeof(__xnErrors), "OnError", 11, "Disk full", "Backup", "", 0, 0);
        errors.OnError -= errorsA;
        source.Raise(typeof(__xnErrors), "OnError", 12, "Disk still full", "Backup", "", 0, 0);

        Console.WriteLine("cptTimeSurveyQty.ChangeRilRight");
        var survey = Provider<__cptTimeSurveyQty_Event>(source);
        __cptTimeSurveyQty_ChangeRilRightEventHandler surveyA = () => Console.WriteLine("  A got ChangeRilRight");
        __cptTimeSurveyQty_ChangeRilRightEventHandler surveyB = () => Console.WriteLine("  B got ChangeRilRight");
        survey.add_ChangeRilRight(surveyA);
        survey.add_ChangeRilRight(surveyB);
        source.Raise(typeof(__cptTimeSurveyQty), "ChangeRilRight");
        survey.remove_ChangeRilRight(surveyA);
        source.Raise(typeof(__cptTimeSurveyQty), "ChangeRilRight");

        Console.WriteLine("xnDialogs.DialogOK and InitDialog");
        var dialogs = Provider<__xnDialogs_Event>(source);
        __xnDialogs_DialogOKEventHandler dialogA = (ref bool cancel) => Console.WriteLine("  A got DialogOK, cancel " + cancel);
        __xnDialogs_DialogOKEventHandler dialogB = (ref bool cancel) => { Console.WriteLine("  B got DialogOK, cancel " + cancel + ", sets it"); cancel = true; };
        __xnDialogs_InitDialogEventHandler init = hDlg => Console.WriteLine("  InitDialog got hDlg " + hDlg);
        dialogs.add_DialogOK(dialogA);
        dialogs.add_DialogOK(dialogB);
        dialogs.add_InitDialog(init);
        Console.WriteLine("  source reads cancel " + source.Raise(typeof(__xnDialogs), "DialogOK", false)[0]);
        source.Raise(typeof(__xnDialogs), "InitDialog", 42);
        dialogs.remove_DialogOK(dialogB);
        Console.WriteLine("  source reads cancel " + source.Raise(typeof(__xnDialogs), "DialogOK", false)[0]);

        Console.WriteLine("xnTimer.OnTimer");
        var timer = Provider<__xnTimer_Event>(source);
        __xnTimer_OnTimerEventHandler timerA = () => Console.WriteLine("  A got OnTimer");
        __xnTimer_OnTimerEventHandler timerB = () => Console.WriteLine("  B got OnTimer");
        timer.add_OnTimer(timerA);
        timer.add_OnTimer(timerB);
        source.Raise(typeof(__xnTimer), "OnTimer");
        timer.remove_OnTimer(timerA);
        source.Raise(typeof(__xnTimer), "OnTimer");
    }
}
