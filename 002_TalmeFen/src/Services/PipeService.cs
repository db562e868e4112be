/*
 * Runs a named-pipe server and pushes queued JSON messages to connected clients. Start creates the
 * server once and tracks client pipe names through connect and disconnect events. A background
 * loop polls every 100 ms and sends one queued message at a time while at least one client is
 * connected. QueueMessage serializes data with full type names and skips a message already waiting
 * in the queue. Destroy clears the started flag, which ends the loop, and disposes the server.
 */
using TalmeFen.Utility;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using System;
using System.Security.Principal;
using static TalmeFen.Services.PipeService;

namespace TalmeFen.Services;

public class PipeService : IPipeService
{
    private IPipeServerFactory jp;
    private IPipeServerUtility<string>? server = null;

    /// <summary>
    /// Guards against a second Start and keeps the send loop running; it is cleared on start
    /// failure and by Destroy.
    /// </summary>
    private bool pipeServerStarted = false;

    private readonly List<string> clients;
    private readonly Queue<string> messageQueue;
    
    public PipeService(IPipeServerFactory pipeServerFactory)
    {
        jp = pipeServerFactory;
        clients = new();
        messageQueue = new();
    }

    public async Task Start()
    {
        if (pipeServerStarted) return;
        pipeServerStarted = true;

        // The loop starts before the server exists and idles until server is set and a client
        // connects.
        _ = ProcessMessageQueue();
        await Task.Run(async () =>
        {
            try
            {
                server = jp.Create<string>("af5ac38a-56ca-4e1a-877a-93cd4ca562a0");
                server.AllowUsersReadWrite();
                server.ClientConnected += (o, args) =>
                {
                    lock (clients) clients.Add(args.Connection.PipeName);
                    Facade.Log.LogInformation("Client {pipeName} connected", args.Connection.PipeName);
                };
                server.ExceptionOccurred += (o, args) =>
                {
                    Facade.Log.LogError("{ex}", args.Exception);
                };
                server.ClientDisconnected += (o, args) =>
                {
                    lock (clients) clients.Remove(args.Connection.PipeName);
                    Facade.Log.LogInformation("Client {pipeName} disconnected", args.Connection.PipeName);
                };
                await server.StartAsync();
            }
            catch (Exception e)
            {
                // Clearing the flag lets a later Start try again; the send loop exits when it next
                // sees the flag cleared.
                pipeServerStarted = false;
                if (server != null)
                {
                    await server.DisposeAsync();
                    server = null;
                }
                Facade.Log.LogError("Pipe server failed to start: {ex}", e);
            }
        });
    }

    private async Task ProcessMessageQueue()
    {
        while (pipeServerStarted)
        {
            try
            {
                string? msg = null;
                bool hasClients;
                lock (clients) hasClients = clients.Count > 0;
                // Messages stay queued while no client is connected; with a client, at most one
                // message is dequeued per 100 ms pass.
                if (server != null && hasClients)
                    lock (messageQueue) messageQueue.TryDequeue(out msg);
                if (server != null && msg != null)
                {
                    Facade.Log.LogInformation("sending message {message}", msg);
                    await server.WriteAsync(msg);
                }
                await Task.Delay(100);
            }
            catch (Exception ex)
            {
                Facade.Log.LogError("{ex}", ex);
                await Task.Delay(100);
            }
        }
    }

    public void QueueMessage(object data)
    {
        try
        {
            JsonSerializerSettings settings = new()
            {
                TypeNameHandling = TypeNameHandling.All
            };
            string msg = JsonConvert.SerializeObject(data, settings);
            Facade.Log.LogInformation("queueing message {message}", msg);
            lock (messageQueue)
            {
                // The duplicate check compares the serialized text, so an identical message
                // already waiting is dropped; Contains scans the whole queue.
                if (!messageQueue.Contains(msg))
                    messageQueue.Enqueue(msg);
            }
        }
        catch (Exception ex) 
        {
            Facade.Log.LogError("{ex}", ex);
        }

    }

    public async Task Destroy()
    {
        pipeServerStarted = false;
        if (server != null)
        {
            Facade.Log.LogError("disposing");
            await server.DisposeAsync();
        }
    }
}
