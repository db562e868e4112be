/*
 * Each REST call and the task-response mutation report their outcome to the shared status service,
 * then rethrow any failure so callers still see it. Fetching runs a GET filtered by the agent's
 * wcms_id and unpacks the embedded task list. Marking a task fetched sends a partial task model by
 * PUT. Task responses and patient call-ins go out as named GraphQL mutations whose errors become a
 * GraphQLException. The constructor fixes the REST endpoint that every later REST call uses.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using TalmeFen.Api.GraphQLModels;
using TalmeFen.Api.GraphQLQueries;
using TalmeFen.Api.RestModels;
using TalmeFen.Config;
using TalmeFen.Exceptions;
using GraphQL;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json.Linq;

namespace TalmeFen.Api;

/// <summary>
/// Talks to the evvovel service: REST for fetching tasks and marking them fetched, GraphQL for task
/// responses and patient call-in.
/// </summary>
public class TouchClinicalTasksApi : ITouchClinicalTasksApi
{
	private readonly IEvvovelBaseApi baseApi;
	private readonly int wcmsId;
	private readonly IStatusService statusService;
	private readonly IBaseGraphQL baseGraphQL;

	public TouchClinicalTasksApi(IAgent agent, IEvvovelBaseApi _baseApi, IBaseGraphQL _baseGraphQL,
		IStatusService _statusService)
	{
		statusService = _statusService;
		// A missing WcmsId becomes 0, and that 0 is then sent as wcms_id in the GET filter and in
		// PutFetched.
		wcmsId = agent.WcmsId.GetValueOrDefault();
		baseApi = _baseApi;
		baseGraphQL = _baseGraphQL;

		// The endpoint is set on the injected instance, so any other holder of the same baseApi
		// object sees it too.
		baseApi.Endpoint = "touch-clinical-tasks";
	}

	public async Task<TouchClinicalTaskModel[]> Get()
	{
		var urlParams = new Dictionary<string, string> { { "wcms_id", wcmsId.ToString() ?? "" } };
		var request = baseApi.Get(urlParams);

		HttpResponseMessage result;
		// Any failure, including a non-2xx status turned into an exception by
		// EnsureSuccessStatusCode, sets the fail status and is rethrown.
		try
		{
			result = await request;
			result.EnsureSuccessStatusCode();
			statusService.EvvovelSuccessStatus();
		}
		catch (Exception e)
		{
			statusService.EvvovelFailStatus("Failed to get tasks: " + e.Message);
			throw;
		}

		var tasks = await result.Content.ReadAsStringAsync();
		Facade.Log.LogDebug("{tasks}", tasks);

		// If either _embedded or touch_clinical_tasks is missing, the result is an empty array
		// rather than null; a body that is not a JSON object makes Parse throw.
		return JObject.Parse(tasks)["_embedded"]?["touch_clinical_tasks"]?.ToObject<TouchClinicalTaskModel[]>() ??
		       Array.Empty<TouchClinicalTaskModel>();
	}

	public async Task CallIn(string patient, string destination, string siteId, string? nhsNumber = null)
	{
		var request = new GraphQLRequest
		{
			Query = AgentTaskQueries.CallPatientFromClinical.Item2,
			OperationName = AgentTaskQueries.CallPatientFromClinical.Item1,
			Variables = new
			{
				CallingPatientExt = patient,
				CallingPatientInt = destination,
				NhsNumber = nhsNumber,
				siteId = siteId
			}
		};

		var graphQLResponse = await baseGraphQL.SendMutationAsync<CallPatientFromClinicalResponse>(request);
		// CallIn does not touch the status service, so GraphQL errors surface only as this
		// exception.
		if (graphQLResponse.Errors != null)
		{
			throw new GraphQLException(graphQLResponse.Errors);
		}
	}


	private async Task<bool> Put(TouchClinicalTaskModel task)
	{
		var request = baseApi.Put(task.id, task);

		var success = true;
		try
		{
			var postResponse = await request;
			// A 409 Conflict is a soft failure: the method returns false without throwing and
			// still reports success status.
			if (postResponse.StatusCode == HttpStatusCode.Conflict)
			{
				success = false;
			}
			else
			{
				postResponse.EnsureSuccessStatusCode();
			}

			statusService.EvvovelSuccessStatus();
		}
		catch (Exception e)
		{
			statusService.EvvovelFailStatus("Failed to mark task as fetched: " + e.Message);
			throw;
		}

		return success;
	}

	public async Task<bool> Put(TouchClinicalTaskResponseModel response, string id)
	{
		var request = new GraphQLRequest
		{
			Query = AgentTaskQueries.UpdateAgentTask.Item2,
			OperationName = AgentTaskQueries.UpdateAgentTask.Item1,
			Variables = new { updateAgentTaskId = id, input = new { taskResponse = response } }
		};

		try
		{
			var postResponse = await baseGraphQL.SendMutationAsync<UpdateAgentTaskResponse>(request);
			if (postResponse.Errors != null)
			{
				// This exception is caught just below, so GraphQL errors also set the fail status
				// before being rethrown.
				throw new GraphQLException(postResponse.Errors);
			}

			statusService.EvvovelSuccessStatus();
		}
		catch (Exception e)
		{
			statusService.EvvovelFailStatus("Failed to update task response: " + e.Message);
			throw;
		}

		// This line is reached only when no error occurred, so the result is always true and
		// failures arrive as exceptions.
		return true;
	}

	public async Task<bool> PutFetched(string id)
	{
		// The fetched flag is the string "true". The call returns false when the server answers
		// 409 Conflict.
		var patchObject = new TouchClinicalTaskModel { fetched = "true", wcms_id = wcmsId, id = id };
		return await Put(patchObject);
	}
}
