using System;
using System.Collections.Generic;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;

namespace Design.Tests {
    // Answers interface calls from a name -> value map; "Item" calls index into the map, other methods return null.
    class Fake<T> : RealProxy where T : class {
        readonly IDictionary<string, object> values;
        Fake(IDictionary<string, object> values) : base(typeof(T)) { this.values = values; }
        public static T Create(IDictionary<string, object> values) { return (T)new Fake<T>(values).GetTransparentProxy(); }
        public override IMessage Invoke(IMessage msg) {
            var call = (IMethodCallMessage)msg;
            string name = call.MethodName.StartsWith("get_") ? call.MethodName.Substring(4) : call.MethodName;
            object result;
            if(name == "Item" && call.ArgCount == 1)
                values.TryGetValue(call.GetArg(0).ToString(), out result);
            else
                values.TryGetValue(name, out result);
            return new ReturnMessage(result, null, 0, call.LogicalCallContext, call);
        }
    }
    static class DteFakes {
        public const string CSharpProjectKind = "{FAE04EC0-301F-11D3-BF4B-00C04F79EFBC}";
        public static EnvDTE.Project Project(string kind, IDictionary<string, object> properties) {
            var items = new Dictionary<string, object>();
            foreach(var pair in properties)
                items[pair.Key] = Fake<EnvDTE.Property>.Create(new Dictionary<string, object> { { "Name", pair.Key }, { "Value", pair.Value } });
            return Fake<EnvDTE.Project>.Create(new Dictionary<string, object> {
                { "Kind", kind }, { "Properties", Fake<EnvDTE.Properties>.Create(items) }
            });
        }
    }
}
