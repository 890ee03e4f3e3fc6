/*
 * Represents an action run through one parameterless Execute call.
 */
namespace Observer
{
	public interface ICommand
	{
		void Execute();
	}
}
