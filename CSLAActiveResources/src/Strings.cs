/*
 * Loads the embedded string resources once, on first use of the type, and returns them by key.
 */
namespace CSLA.ActiveResources {

	/// <summary>
		/// A Strongly Typed base class for our resource manager.
		/// </summary>

	public class Strings {
		public static System.Resources.ResourceManager rm;

		static Strings() {
			rm = new System.Resources.ResourceManager("CSLA.ActiveResources.Strings", System.Reflection.Assembly.GetExecutingAssembly());
		}

		public Strings() {
		}
			
			/// <summary>
			/// Looks up the key under the current UI culture; an unknown key yields null.
			/// </summary>
			public static string GetResourceString(string name) {
				// read our resource for the string in question
				return rm.GetString(name);
			}

	}


}
