// Stand-in for the service's server that the TalmeFen agent talks to (which this machine lacks):
// its REST API (agent-login, client-logs, touch-clinical-tasks), its GraphQL endpoint (the agent's
// operations, dispatched by their root field, no GraphQL engine) and its socket.io server with the
// Laravel Echo channel protocol (subscribe/unsubscribe, presence members, whispers). It keeps its
// own in-memory data: practices (sites) and their settings, pairing codes, agents, tokens, tasks,
// task responses, client logs, IM1 transactions, call-ins, step-downs and last-seen times.
// Under /test/ it takes the calls a user of the service makes (set up a practice, enter a pairing
// code, ask for a clinical task, delete an agent) and shows what the agents did.
// Start: node server.js [port]   (default 5090, on 127.0.0.1)
'use strict';
const http = require('http');
const crypto = require('crypto');
const { Server } = require('socket.io');

const port = Number(process.argv[2] || 5090);

const sites = new Map();     // wcmsId -> { wcmsId, odsCode, clinicalSystem, agentSettings, mobileEnabled }
const agents = new Map();    // guid -> { id, guid, password, wcmsId, name, approveConnection, ... }
const tokens = new Map();    // access token -> agent guid
const pairings = new Map();  // pairing code -> { code, guid, name }
const tasks = new Map();     // task id -> { id, wcms_id, method, request, fetched, fetchedBy, response }
const clientLogs = [];
const im1Transactions = [];
const callIns = [];
const members = new Map();   // presence channel -> Map(socket id -> member)
let nextId = 1;

const newId = () => nextId++;
const randomHex = (bytes) => crypto.randomBytes(bytes).toString('hex');
const siteByOds = (odsCode) => [...sites.values()].find(s => s.odsCode === odsCode);
const agentChannel = (guid) => `private-agent.${guid}`;
const tasksChannel = (wcmsId) => `presence-touchTasks.wcms.${wcmsId}`;

function agentOf(req) {
    const auth = req.headers.authorization || '';
    const guid = tokens.get(auth.replace(/^Bearer\s+/i, ''));
    return guid && agents.get(guid);
}

// The agent's settings as selfAgentDetails and the AgentEvent carry them.
function agentDetails(agent) {
    const site = sites.get(agent.wcmsId) || {};
    return {
        type: 'agent',
        approveConnection: agent.approveConnection,
        organisationSettings: { clinicalSystem: site.clinicalSystem },
        touchSite: { install: { mobileEnabled: String(!!site.mobileEnabled) } },
        agentSettings: { ...(site.agentSettings || {}), updatedAt: site.updatedAt },
    };
}

function createAgent(name, site) {
    const agent = {
        id: newId(), guid: crypto.randomUUID(), password: randomHex(16), wcmsId: site.wcmsId, name,
        approveConnection: true, lastSeen: null, connected: null, connectionStatus: null, stepDowns: [],
    };
    agents.set(agent.guid, agent);
    return agent;
}

// ---- GraphQL: one handler per root field; each returns the field's value or throws the error text.
const graphQL = {
    getAgentCode(vars) {
        const pairing = { code: String(crypto.randomInt(100000, 1000000)), guid: crypto.randomUUID(), name: vars.name };
        pairings.set(pairing.code, pairing);
        return { code: pairing.code, guid: pairing.guid };
    },
    createAgentDetails(vars) {
        const site = siteByOds(vars.odsCode);
        if (!site) throw new Error(`No practice with ODS code ${vars.odsCode}`);
        const agent = createAgent(vars.name, site);
        return { guid: agent.guid, password: agent.password, wcmsId: agent.wcmsId };
    },
    selfAgentDetails(vars, agent) {
        return agentDetails(agent);
    },
    updateAgentLastSeen(vars, agent) {
        agent.lastSeen = new Date().toISOString();
        agent.connected = vars.connected;
        return true;
    },
    stepDownAgent(vars, agent) {
        agent.stepDowns.push(new Date().toISOString());
        return true;
    },
    callPatientFromClinical(vars, agent) {
        callIns.push({
            agent: agent.guid, patient: vars.CallingPatientExt, destination: vars.CallingPatientInt,
            nhsNumber: vars.NhsNumber, siteId: vars.siteId, at: new Date().toISOString(),
        });
        return true;
    },
    updateAgentTask(vars, agent) {
        const task = tasks.get(String(vars.updateAgentTaskId));
        if (!task) throw new Error(`No task ${vars.updateAgentTaskId}`);
        if (task.fetchedBy !== agent.guid) throw new Error(`Task ${task.id} is not claimed by this agent`);
        task.response = vars.input.taskResponse.response;
        task.respondedAt = new Date().toISOString();
        return { id: task.id };
    },
    recordIm1Transaction(vars, agent) {
        const record = { id: newId(), agent: agent.guid, ...vars.insert, at: new Date().toISOString() };
        im1Transactions.push(record);
        return { id: record.id };
    },
};
// Fields the service answers without the agent's token (it has none yet when it asks them).
const anonymous = new Set(['getAgentCode', 'createAgentDetails']);

function runGraphQL(req, body) {
    const field = (/^[^{]*\{\s*(\w+)/.exec(body.query || '') || [])[1] || body.operationName;
    const handler = graphQL[field];
    if (!handler) return { data: null, errors: [{ message: `Unknown field ${field}` }] };
    const agent = agentOf(req);
    if (!agent && !anonymous.has(field)) return { data: null, errors: [{ message: 'Unauthenticated.' }] };
    try {
        return { data: { [field]: handler(body.variables || {}, agent) } };
    } catch (e) {
        return { data: null, errors: [{ message: e.message }] };
    }
}

// ---- REST
function route(req, url, body) {
    const path = url.pathname;
    let m;

    if (req.method === 'POST' && path === '/graphql') return [200, runGraphQL(req, body)];

    if (req.method === 'POST' && path === '/api/agent-login') {
        const agent = agents.get(body.username);
        if (!agent || agent.password !== body.password) return [401, { message: 'Invalid credentials' }];
        const token = randomHex(20);
        tokens.set(token, agent.guid);
        return [200, { access_token: token, token_type: 'Bearer' }];
    }

    if (path.startsWith('/api/')) {
        const agent = agentOf(req);
        if (!agent) return [401, { message: 'Unauthenticated.' }];

        if (req.method === 'POST' && path === '/api/client-logs') {
            const log = { id: newId(), agent: agent.guid, ...body };
            clientLogs.push(log);
            return [201, log];
        }
        if (req.method === 'GET' && path === '/api/touch-clinical-tasks') {
            const wcmsId = Number(url.searchParams.get('wcms_id'));
            if (wcmsId !== agent.wcmsId) return [403, { message: 'Not this agent\'s site' }];
            const open = [...tasks.values()].filter(t => t.wcms_id === wcmsId && !t.fetched);
            return [200, { _embedded: { touch_clinical_tasks: open } }];
        }
        if (req.method === 'PUT' && (m = /^\/api\/touch-clinical-tasks\/([^/]+)$/.exec(path))) {
            const task = tasks.get(m[1]);
            if (!task) return [404, { message: 'Not found' }];
            if (task.wcms_id !== agent.wcmsId) return [403, { message: 'Not this agent\'s site' }];
            if (body.fetched) {
                // A task is claimed once; whoever comes second gets a conflict.
                if (task.fetched) return [409, { message: 'Task already fetched' }];
                task.fetched = 'true';
                task.fetchedBy = agent.guid;
            }
            if (body.response != null) task.response = body.response;
            return [200, task];
        }
    }

    // ---- The user's side of the service.
    if (req.method === 'PUT' && (m = /^\/test\/sites\/([^/]+)$/.exec(path))) {
        // A practice and its settings, as the user sets them; its agents are told of the change.
        const odsCode = decodeURIComponent(m[1]);
        const site = siteByOds(odsCode) || { wcmsId: newId(), odsCode };
        Object.assign(site, {
            clinicalSystem: String(body.clinicalSystem), agentSettings: body.agentSettings || {},
            mobileEnabled: !!body.mobileEnabled, updatedAt: new Date().toISOString(),
        });
        sites.set(site.wcmsId, site);
        for (const agent of agents.values()) {
            if (agent.wcmsId === site.wcmsId) {
                emit(agentChannel(agent.guid), 'App\\Events\\AgentEvent', { agent: agentDetails(agent) });
            }
        }
        return [200, site];
    }
    if (req.method === 'POST' && path === '/test/pairing') {
        // The user enters the code the agent shows, for a practice: the agent gets its credentials.
        const pairing = pairings.get(String(body.code));
        const site = siteByOds(body.odsCode);
        if (!pairing || !site) return [404, { message: 'Unknown pairing code or ODS code' }];
        pairings.delete(pairing.code);
        const agent = createAgent(pairing.name, site);
        emit(`agentPairing.${pairing.guid}`, 'App\\Events\\AgentPairingEvent',
            { data: { guid: agent.guid, password: agent.password, wcmsId: agent.wcmsId } });
        return [201, { guid: agent.guid, wcmsId: agent.wcmsId }];
    }
    if (req.method === 'POST' && path === '/test/tasks') {
        // A clinical task for a practice's agent: method is the clinical operation, request its input.
        const site = body.odsCode != null ? siteByOds(body.odsCode) : sites.get(Number(body.wcms_id));
        if (!site) return [404, { message: 'Unknown practice' }];
        const task = {
            id: String(newId()), wcms_id: site.wcmsId, method: body.method,
            request: body.request == null || typeof body.request === 'string' ? body.request : JSON.stringify(body.request),
            fetched: null, fetchedBy: null, response: null, created_at: new Date().toISOString(),
        };
        tasks.set(task.id, task);
        emit(tasksChannel(site.wcmsId), 'App\\Events\\TaskEvent', { task });
        return [201, task];
    }
    if (req.method === 'GET' && (m = /^\/test\/tasks\/([^/]+)$/.exec(path))) {
        const task = tasks.get(m[1]);
        return task ? [200, task] : [404, { message: 'Not found' }];
    }
    if (req.method === 'DELETE' && (m = /^\/test\/agents\/([^/]+)$/.exec(path))) {
        const agent = agents.get(m[1]);
        if (!agent) return [404, { message: 'Not found' }];
        agents.delete(agent.guid);
        for (const [token, guid] of tokens) if (guid === agent.guid) tokens.delete(token);
        emit(agentChannel(agent.guid), 'App\\Events\\AgentResetEvent', { agent: agent.guid });
        return [200, { deleted: agent.guid }];
    }
    if (req.method === 'GET' && path === '/test/state') {
        return [200, {
            sites: [...sites.values()], agents: [...agents.values()], pairings: [...pairings.values()],
            tasks: [...tasks.values()], clientLogs, im1Transactions, callIns,
        }];
    }
    return [404, { message: 'Not found' }];
}

const server = http.createServer((req, res) => {
    let text = '';
    req.on('data', chunk => text += chunk);
    req.on('end', () => {
        let status, result;
        try {
            [status, result] = route(req, new URL(req.url, 'http://localhost'), text ? JSON.parse(text) : {});
        } catch (e) {
            [status, result] = [400, { message: e.message }];
        }
        res.writeHead(status, { 'Content-Type': 'application/json' });
        res.end(JSON.stringify(result));
    });
});

// ---- socket.io, Laravel Echo style: every event carries [channel, payload].
const io = new Server(server, { cors: { origin: '*' } });

function emit(channel, event, payload) {
    io.to(channel).emit(event, channel, payload);
}

// Private and presence channels need the token of the agent they belong to.
function mayJoin(channel, agent) {
    let m;
    if ((m = /^private-agent\.(.+)$/.exec(channel))) return !!agent && agent.guid === m[1];
    if ((m = /^presence-touchTasks\.wcms\.(\d+)$/.exec(channel))) return !!agent && agent.wcmsId === Number(m[1]);
    return !/^(private|presence)-/.test(channel);
}

function leave(socket, channel) {
    socket.leave(channel);
    const list = members.get(channel);
    const member = list && list.get(socket.id);
    if (member) {
        list.delete(socket.id);
        emit(channel, 'presence:leaving', member);
    }
}

io.on('connection', (socket) => {
    socket.on('subscribe', (data) => {
        const channel = data && data.channel;
        const auth = (((data || {}).auth || {}).headers || {}).Authorization || '';
        const guid = tokens.get(auth.replace(/^Bearer\s+/i, ''));
        const agent = guid && agents.get(guid);
        if (!channel || !mayJoin(channel, agent)) {
            socket.emit('subscription_error', channel, 403);
            return;
        }
        socket.join(channel);
        if (channel.startsWith('presence-')) {
            if (!members.has(channel)) members.set(channel, new Map());
            const member = { socketId: socket.id, user_id: agent.id, user_info: { id: agent.id, name: agent.name } };
            members.get(channel).set(socket.id, member);
            socket.emit('presence:subscribed', channel, [...members.get(channel).values()]);
            socket.to(channel).emit('presence:joining', channel, member);
        }
    });

    socket.on('unsubscribe', (data) => leave(socket, data && data.channel));

    // A whisper goes to the channel's other members; an agent's connection status is also kept.
    socket.on('client event', (data) => {
        if (!data || !socket.rooms.has(data.channel)) return;
        socket.to(data.channel).emit(data.eventName, data.channel, data.data);
        const m = /^private-agent\.(.+)$/.exec(data.channel);
        if (m && data.eventName === 'client-connectionStatus' && agents.has(m[1])) {
            agents.get(m[1]).connectionStatus = { ...data.data, at: new Date().toISOString() };
        }
    });

    socket.on('disconnecting', () => {
        for (const channel of socket.rooms) if (channel !== socket.id) leave(socket, channel);
    });
});

server.listen(port, '127.0.0.1', () => console.log(`Evvovel server stand-in listening on http://127.0.0.1:${port}`));
