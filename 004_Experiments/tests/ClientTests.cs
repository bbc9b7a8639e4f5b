/*
 * Replaces Console output with a StringWriter, runs client.Main and checks its non-empty lines in
 * order: a pre-processing and a post-processing trace for ReturnFive and for ReturnSix, with a
 * During line from inside ReturnSix between the two.
 */
using System;
using System.IO;
using Xunit;

public class ClientTests
{
    [Fact]
    public void MainTracesBothCallsAndTheCallFromInside()
    {
        var output = new StringWriter();
        Console.SetOut(output);
        client.Main();
        Assert.Equal(new[] {
            "PreProcessing: TraceMe.ReturnFive(s= stringArg)",
            "PostProcessing: TraceMe.ReturnFive(returned [5])",
            "PreProcessing: TraceMe.ReturnSix(s= six)",
            "During: TraceMe.ReturnSix: Inside MethodCall",
            "PostProcessing: TraceMe.ReturnSix(returned [6])" },
            output.ToString().Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries));
    }
}
