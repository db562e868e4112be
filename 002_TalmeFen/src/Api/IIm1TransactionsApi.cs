namespace TalmeFen.Api;

/// <summary>
/// Records one clinical-system call: its duration, method, request and any failure.
/// </summary>
public interface IIm1TransactionsApi
{
	Task LogTransaction(int responseTimeMilliseconds, string method, object? request, Exception? exception = null, int? numAttachments = 0);
}
