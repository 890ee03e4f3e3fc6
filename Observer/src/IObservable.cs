/*
 * Contract for objects that observers attach to or detach from.
 */
namespace Observer
{
	public interface IObservable
	{
		void Register(IObserver Observer);
		void Unregister (IObserver Observer);
	}
}
