/*
 * Creates a single MyApplication when the class is first used and returns that same instance from
 * the read-only Application property.
 */
namespace LorroRa.My
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;

    [
        EditorBrowsable(EditorBrowsableState.Never),
        GeneratedCode("MyTemplate", "8.0.0.0")
    ]
    internal static class MyProject
    {
        private static readonly MyApplication application = new MyApplication();

        internal static MyApplication Application
        {
            get { return application; }
        }
    }
}
