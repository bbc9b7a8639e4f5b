// An example usage of the calltracing aspect

using System.Runtime.Remoting.Messaging;
using AOP.Experiments;
using System;

/// <summary>
/// Being a ContextBoundObject marked [CallTracing] routes every call through CallTracingAspect,
/// which prints arguments before the call and out parameters and return value after it.
/// </summary>
[CallTracing()]
public class TraceMe : ContextBoundObject
{
    public int ReturnFive(string s)
    {
        return 5;
    }

    public int ReturnSix(string s)
    {
        // Preprocess stored the aspect under ContextName in the logical call context just before
        // this call, so it can be fetched here.
        CallTracingAspect aspect =
             (CallTracingAspect)CallContext.GetData(CallTracingAspect.ContextName);
        aspect.Trace("Inside MethodCall");
        return 6;
    }
}

public class client
{
    public static void Main()
    {
        TraceMe x = new TraceMe();
        // Prints ReturnFive(s= stringArg), then returned [5].
        Int32 retVal = x.ReturnFive("stringArg");
        int a = x.ReturnSix("six");
    }
}
