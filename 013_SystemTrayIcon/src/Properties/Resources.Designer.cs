namespace SystemTrayIcon.Properties {
    
    
    /// <summary>
    ///   The images of Resources.resx (blank placeholders).
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("SystemTrayIcon.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }
        
        internal static System.Drawing.Bitmap Ralvavan {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("Ralvavan")));
            }
        }
        
        internal static System.Drawing.Bitmap RalvavanNote_M {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("RalvavanNote_M")));
            }
        }
    }
}
