using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Activation;
using System.Runtime.Remoting.Contexts;
using System;
using System.Runtime;
using System.Diagnostics;

namespace AOP.Experiments
{
    // This is the actual aspect class that does all the tracing work.
    // It's a simple one using the extensibility classes of .NET remoting.
    // The way that it knows about a method call and its arguments is all via
    // the IMethodMessage interface.
    internal class CallTracingAspect : IMessageSink
    {
        private IMessageSink m_next;
        private string m_typeAndName;

        // Start the sink chain, and get this instance installed before all other sinks
        // on the chain.
        internal CallTracingAspect(IMessageSink next)
        {
            m_next = next;
        }

        public IMessageSink NextSink
        {
            get { return m_next; }
        }

        // Before processing a synchronous message, print it out, then let the sink chain continue
        // processing it.
        public IMessage SyncProcessMessage(IMessage msg)
        {
            Preprocess(msg);
            IMessage msgReturn = m_next.SyncProcessMessage(msg);
            PostProcess(msg, msgReturn);
            return msgReturn;
        }

        // Not used - check for an exception
        public IMessageCtrl AsyncProcessMessage(IMessage msg, IMessageSink replySink)
        {
            throw (new InvalidOperationException());
        }

        // Name of the context that this aspect inserts into the sink chain
        public static string ContextName
        {
            get { return "CallTrace"; }
        }

        // Get information about who called and the argument types at runtime - very simple AOP!
        private void Preprocess(IMessage msg)
        {
            if (!(msg is IMethodMessage)) // Could check for constructor, too
                return;
            IMethodMessage methMsg = msg as IMethodMessage;
            Type myType = Type.GetType(methMsg.TypeName);
            m_typeAndName = myType.Name + "." + methMsg.MethodName;
            Console.Write("PreProcessing: " + m_typeAndName + "(");
            for (int i = 0; i < methMsg.ArgCount; i++)
            {
                if (i > 0)
                    Console.Write(", ");
                Console.Write(methMsg.GetArgName(i) + "= " + methMsg.GetArg(i));
            }
            Console.WriteLine(")");
            methMsg.LogicalCallContext.SetData(ContextName, this);
        }

        // Add some info when you have a trace from outside...a hack to show how to retrieve a trace
        // outside a method, and an example that's probably not a good idea in practice.
        public void Trace(string s)
        {
            Console.WriteLine("During: " + m_typeAndName + ": " + s);
        }

        // After a synchronous message is processed, print information about return values
        private void PostProcess(IMessage msg, IMessage msgReturn)
        {
            if ( !(msg is IMethodMessage) || !(msgReturn is IMethodReturnMessage) )
                return;
            IMethodReturnMessage methReturnMsg = (IMethodReturnMessage) msgReturn;
            Console.Write("PostProcessing: ");
            Exception e = methReturnMsg.Exception;
            if (e != null)
                Console.WriteLine("Exception was thrown: " + e);
            else
            {
                Console.Write(m_typeAndName + "(");
                if (methReturnMsg.OutArgCount > 0)
                {
                    Console.Write("out parameters[");
                    for (int i = 0; i < methReturnMsg.OutArgCount; i++)
                    {
                        if (i > 0)
                            Console.Write(", ");
                        Console.Write(methReturnMsg.GetOutArgName(i) + "= " + methReturnMsg.GetOutArg(i));
                    }
                    Console.Write("]");
                }
                if (methReturnMsg.ReturnValue != null && methReturnMsg.ReturnValue.GetType() != typeof(void))
                    Console.Write("returned [" + methReturnMsg.ReturnValue + "]");
                Console.WriteLine(")");
            }
        }
    }

    // The remoting API requires us to have a class derived from IContextProperty, and
    // this will be the only state that we have to keep our aspect (sink) around (i.e.
    // the next sink on the sink chain.
    public class CallTracingProperty : IContextProperty, IContributeObjectSink
    {
        public IMessageSink GetObjectSink(MarshalByRefObject o, IMessageSink next)
        {
            return new CallTracingAspect(next);
        }

        public bool IsNewContextOK(Context newCtx)
        {
            return true;
        }

        public void Freeze(Context newContext)
        {
        }

        public string Name
        {
           get { return "CallTracingProperty"; }
        }
    }

    // Finally, the context attribute is what is used to apply the context to your objects.
    // Apply [CallTracing] to your classes in order to get this aspect across its methods.
    [AttributeUsage(AttributeTargets.Class)]
    public class CallTracingAttribute : ContextAttribute
    {
        public CallTracingAttribute() : base("CallTracing")
        {
        }

        // Just a helper to make sure we get called - this is the magic that makes all
        // the above pieces fit together and make us work.
        public override void GetPropertiesForNewContext(IConstructionCallMessage ccm)
        {
            ccm.ContextProperties.Add(new CallTracingProperty());
        }
    }
}
