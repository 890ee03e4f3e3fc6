/*
 * Looks up message strings by name through one shared resource manager, built once before the
 * class is first used.
 */
using System;
using System.Resources;
using System.Reflection;

namespace CSLA.Resources
{
    public class Strings
    {
        public static ResourceManager rm;

        static Strings()
        {
            rm = new ResourceManager("CSLA.Resources.Strings", Assembly.GetExecutingAssembly());
        }

        public Strings()
        {
        }

        public static String GetResourceString(string name)
        {
            // Uses the current UI culture; an unknown name returns null.
            return rm.GetString(name);
        }
    }
}
