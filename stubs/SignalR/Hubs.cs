// Plain stand-in for Microsoft.AspNet.SignalR(.Hubs): the hub base class, its caller context, the hub name
// attribute and the hub contexts whose dynamic client calls are recorded per connection for the host's part to
// read (ConnectionManager.TakeCalls), with their arguments in JSON as a browser would get them. It does not talk
// to browsers.
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using System.Security.Principal;
using System.Threading.Tasks;
using Microsoft.AspNet.SignalR.Hubs;
using Newtonsoft.Json;

namespace Microsoft.AspNet.SignalR
{
	public abstract class Hub
	{
		/// <summary>Who called: set by the host's part before it calls the hub.</summary>
		public HubCallerContext Context { get; set; }

		public virtual Task OnConnected() => Task.FromResult(0);
		public virtual Task OnDisconnected(bool stopCalled) => Task.FromResult(0);
		public virtual Task OnReconnected() => Task.FromResult(0);
	}

	public class Cookie
	{
		public Cookie(string Name, string Value) { this.Name = Name; this.Value = Value; }
		public string Name { get; }
		public string Value { get; }
	}

	/// <summary>The cookies of a connection's request; a name not sent gives null.</summary>
	public class RequestCookieCollection
	{
		private readonly Dictionary<string, Cookie> m_Cookies = new Dictionary<string, Cookie>(StringComparer.OrdinalIgnoreCase);

		public Cookie this[string Name] => m_Cookies.TryGetValue(Name, out Cookie c) ? c : null;

		public void Add(Cookie Cookie) { m_Cookies[Cookie.Name] = Cookie; }
	}

	public interface IHubContext
	{
		IHubConnectionContext<dynamic> Clients { get; }
	}

	/// <summary>
	/// One call the server made on a client: the method name and, as the client receives them, its arguments in JSON
	/// taken at the time of the call.
	/// </summary>
	public class ClientCall
	{
		public ClientCall(string Method, object[] Args)
		{
			this.Method = Method;
			Json = Args.Select(a => JsonConvert.SerializeObject(a)).ToArray();
		}
		public string Method { get; }
		public string[] Json { get; }
		public override string ToString() => Method + "(" + string.Join(", ", Json) + ")";
	}

	/// <summary>The connections the host's part connected, and the client calls each received.</summary>
	public class ConnectionManager
	{
		private readonly Dictionary<string, List<ClientCall>> m_Calls = new Dictionary<string, List<ClientCall>>();

		public IHubContext GetHubContext<T>() where T : Hub => new HubContext(this);

		/// <summary>Starts recording the calls made on this connection.</summary>
		public void Connect(string ConnectionId)
		{
			lock (m_Calls) if (!m_Calls.ContainsKey(ConnectionId)) m_Calls.Add(ConnectionId, new List<ClientCall>());
		}

		/// <summary>Stops recording for this connection; its calls not taken are dropped.</summary>
		public void Disconnect(string ConnectionId)
		{
			lock (m_Calls) m_Calls.Remove(ConnectionId);
		}

		public IList<string> ConnectionIds
		{
			get { lock (m_Calls) return m_Calls.Keys.ToList(); }
		}

		/// <summary>The calls this connection received since the last time they were taken.</summary>
		public IList<ClientCall> TakeCalls(string ConnectionId)
		{
			lock (m_Calls)
			{
				if (!m_Calls.TryGetValue(ConnectionId, out List<ClientCall> calls)) return new List<ClientCall>();
				m_Calls[ConnectionId] = new List<ClientCall>();
				return calls;
			}
		}

		internal void Record(IEnumerable<string> ConnectionIds, ClientCall Call)
		{
			lock (m_Calls)
				foreach (string id in ConnectionIds)
					if (m_Calls.TryGetValue(id, out List<ClientCall> calls)) calls.Add(Call);
		}
	}

	public static class GlobalHost
	{
		public static ConnectionManager ConnectionManager { get; } = new ConnectionManager();
	}

	internal class HubContext : IHubContext
	{
		public HubContext(ConnectionManager Manager) { Clients = new HubConnectionContext(Manager); }
		public IHubConnectionContext<dynamic> Clients { get; }
	}

	internal class HubConnectionContext : IHubConnectionContext<object>
	{
		private readonly ConnectionManager m_Manager;

		public HubConnectionContext(ConnectionManager Manager) { m_Manager = Manager; }

		public dynamic All => new ClientProxy(m_Manager, () => m_Manager.ConnectionIds);
		public dynamic Client(string connectionId) => new ClientProxy(m_Manager, () => new[] { connectionId });
		public dynamic Clients(IList<string> connectionIds) => new ClientProxy(m_Manager, () => connectionIds.ToList());
	}

	/// <summary>Records every method called on it as a call on each of its connections.</summary>
	internal class ClientProxy : DynamicObject
	{
		private readonly ConnectionManager m_Manager;
		private readonly Func<IEnumerable<string>> m_Targets;

		public ClientProxy(ConnectionManager Manager, Func<IEnumerable<string>> Targets) { m_Manager = Manager; m_Targets = Targets; }

		public override bool TryInvokeMember(InvokeMemberBinder binder, object[] args, out object result)
		{
			m_Manager.Record(m_Targets(), new ClientCall(binder.Name, args));
			result = Task.FromResult(0);
			return true;
		}
	}
}

namespace Microsoft.AspNet.SignalR.Hubs
{
	/// <summary>The name clients know a hub by.</summary>
	[AttributeUsage(AttributeTargets.Class, AllowMultiple = false)]
	public sealed class HubNameAttribute : Attribute
	{
		public HubNameAttribute(string hubName) { }
	}

	public class HubCallerContext
	{
		public HubCallerContext(string ConnectionId, IPrincipal User, RequestCookieCollection RequestCookies)
		{
			this.ConnectionId = ConnectionId;
			this.User = User;
			this.RequestCookies = RequestCookies ?? new RequestCookieCollection();
		}

		public string ConnectionId { get; }
		public IPrincipal User { get; }
		public RequestCookieCollection RequestCookies { get; }
	}

	public interface IHubConnectionContext<T>
	{
		T All { get; }
		T Client(string connectionId);
		T Clients(IList<string> connectionIds);
	}
}
