// Stand-in for the Windows script control, a COM object that can't be had here: only the members that
// ESCal3's Calculator calls late-bound. CreateObject finds it under both names the Calculator asks for
// ("Jscript", then "MSScriptControl.ScriptControl"); the JScript it is given runs on Jint.
using System.Linq;
using System.Runtime.InteropServices;
using Jint;
using Jint.Native;

namespace MSScriptControl
{
    [ProgId("Jscript")]
    public class ScriptControl
    {
        private Engine engine = new Engine();

        public bool UseSafeSubset { get; set; }
        public string Language { get; set; } = "JScript";

        public object Eval(string expression)
        {
            return engine.Execute(expression).GetCompletionValue().ToObject();
        }

        public void AddCode(string code)
        {
            engine.Execute(code);
        }

        public object Run(string procedureName, params object[] parameters)
        {
            JsValue[] args = parameters.Select(p => JsValue.FromObject(engine, p)).ToArray();
            return engine.Invoke(procedureName, args).ToObject();
        }

        public void Reset()
        {
            engine = new Engine();
        }
    }
}
