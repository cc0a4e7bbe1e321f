// Stand-in for the maker's SPIMutexTraced/SPIMutexWait: a named lock that the same thread may take again,
// held for the life of a SPIMutexWait (using block).
using System;
using System.Threading;

namespace SPICommonLib4
{
	/// <summary>A re-entrant named lock.</summary>
	public class SPIMutexTraced
	{
		private readonly object m_Lock = new object();

		public SPIMutexTraced(string Name) { }

		public void Enter() => Monitor.Enter(m_Lock);

		public void Exit() => Monitor.Exit(m_Lock);
	}

	/// <summary>Takes the lock when made and leaves it when disposed.</summary>
	public sealed class SPIMutexWait : IDisposable
	{
		private SPIMutexTraced m_Mutex;

		public SPIMutexWait(SPIMutexTraced Mutex)
		{
			Mutex.Enter();
			m_Mutex = Mutex;
		}

		public void Dispose()
		{
			m_Mutex?.Exit();
			m_Mutex = null;
		}
	}
}
