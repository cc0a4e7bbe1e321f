// Stand-in for the maker's SPIMutexTraced/SPIMutexWait: a named lock that the same thread may take again,
// held for the life of a SPIMutexWait (using block).
using System;
using System.Threading;

namespace SPICommonLib4
{
	/// <summary>A re-entrant named lock; it knows which thread holds it and how often.</summary>
	public class SPIMutexTraced
	{
		private readonly object m_Lock = new object();
		private int m_Count;

		public SPIMutexTraced(string Name) { this.Name = Name; }

		public string Name { get; }

		/// <summary>Managed id of the thread holding the lock; 0 when free.</summary>
		public int OwnerThreadId { get; private set; }

		/// <summary>How many times the owner has taken the lock without leaving it.</summary>
		public int HoldCount => m_Count;

		public void Enter()
		{
			Monitor.Enter(m_Lock);
			OwnerThreadId = Thread.CurrentThread.ManagedThreadId;
			m_Count++;
		}

		public void Exit()
		{
			if (--m_Count == 0) OwnerThreadId = 0;
			Monitor.Exit(m_Lock);
		}

		public override string ToString() => string.Format("{0} (owner thread {1}, held {2})", Name, OwnerThreadId, m_Count);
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
