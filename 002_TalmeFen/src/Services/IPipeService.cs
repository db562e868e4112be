namespace TalmeFen.Services;

/// <summary>
/// The named-pipe server for the user-session helper: queued messages go to connected clients.
/// </summary>
public interface IPipeService
{
	Task Start();

	void QueueMessage(object data);

	Task Destroy();
}
