/*
 * Static debug helpers: WriteLine overloads taking a message, exception or source object, and a
 * reader for the current process's private memory size.
 */
using System;


namespace TelveTor.DebugUtilities {
	public class DebugUtils {
		public static void WriteLine(string source) {
        }

        public static void WriteLine (string source, Exception exception) { }

        public static void WriteLine (string source, Exception exception, object sourceObject) {
            // The object's ToString is called inside a catch-all, so any exception it throws is
            // swallowed here.
            try {
                if (sourceObject!=null) {
                    sourceObject.ToString();
                }
            }
            catch {
                
            }
        }

        public static void WriteLine(Exception exception) {
        }


        public static long GetCurrentProcessPrivateMemorySize64() {
            // PrivateMemorySize64 is in bytes.
            long r = System.Diagnostics.Process.GetCurrentProcess().PrivateMemorySize64;
            return r;
        }
    }

    
}
