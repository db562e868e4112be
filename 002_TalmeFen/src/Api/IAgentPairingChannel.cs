namespace TalmeFen.Api;

/// <summary>
/// The pairing channel: OnPairing hands over the credentials the service sends once the user has
/// entered the pairing code.
/// </summary>
public interface IAgentPairingChannel
{
	void OnPairing(Action<GraphQLModels.Agent> callback);

	Task Subscribe();

	Task Unsubscribe();
}
