// Stand-in for the maker's status monitor client (SPIStatusMonLib.StatusMon): holds the service sets of the
// products asked for and the jobs their schedulers report, and raises the events the web part listens to.
// The schedulers are the stand-in's XML data (StandInData.cs); nothing here talks to a real scheduler.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using SPICommonLib4;
using SPIComServiceSetLib;

namespace SPIStatusMonLib
{
	public delegate void StatusItemChangedEventHandler(JobStatusItem StatusItem);
	public delegate void StatusItemListChangedEventHandler(NotifyCollectionChangedEventArgs e);

	public class StatusMon : INotifyPropertyChanged, IDisposable
	{
		/// <summary>The data file read; null takes the one named by the appSetting SchedulerStandInData.</summary>
		public static string DataFilePath { get; set; }

		private readonly object m_Lock = new object();
		private readonly Dictionary<string, JobStatusItem> m_Jobs = new Dictionary<string, JobStatusItem>();
		private string m_StatusErrorMessages = "";

		public StatusMon(SPICommon cSPI, List<SPICommon.ProductIds> ProductList)
		{
			StandInData data = StandInData.Load(CurrentDataFile());
			LicensedOrgName = data.LicensedOrgName;
			foreach (var product in ProductList)
				ServiceSets.Add(new ComServiceSet(this, product, data));
		}

		public List<ComServiceSet> ServiceSets { get; } = new List<ComServiceSet>();

		public string LicensedOrgName { get; private set; }

		/// <summary>One line for each scheduler that could not be asked; empty when all answer.</summary>
		public string StatusErrorMessages => m_StatusErrorMessages;

		public event StatusItemChangedEventHandler StatusItemChanged;
		public event StatusItemListChangedEventHandler StatusItemListChanged;
		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>The jobs held now, as copies.</summary>
		public List<JobStatusItem> JobStatusItems
		{
			get { lock (m_Lock) return m_Jobs.Values.Select(j => j.Clone()).ToList(); }
		}

		internal static string CurrentDataFile() => DataFilePath ?? StandInData.PathFromSettings();

		/// <summary>
		/// Reads the data file again: jobs not held yet are reported as added, jobs held but gone from the file
		/// as removed; schedulers marked offline are named in StatusErrorMessages.
		/// </summary>
		public void AskSchedulersForJobsStatus()
		{
			StandInData data = StandInData.Load(CurrentDataFile());
			var added = new List<JobStatusItem>();
			var removed = new List<JobStatusItem>();
			string errors;
			lock (m_Lock)
			{
				LicensedOrgName = data.LicensedOrgName;
				var seen = new HashSet<string>();
				var offline = new List<string>();
				foreach (ComServiceSet set in ServiceSets)
				{
					foreach (SchedulerData sched in data.Schedulers.Where(s => s.ProductId == set.ProductId))
					{
						set.FindOrAddService(sched);
						if (!sched.Online)
						{
							offline.Add(string.Format("Scheduler {0} is offline.", sched.Name));
							continue;
						}
						foreach (JobStatusItem job in sched.Jobs)
						{
							seen.Add(job.EntKey);
							if (!m_Jobs.ContainsKey(job.EntKey))
							{
								m_Jobs.Add(job.EntKey, job);
								added.Add(job.Clone());
							}
						}
					}
				}
				foreach (string key in m_Jobs.Keys.Where(k => !seen.Contains(k)).ToList())
				{
					removed.Add(m_Jobs[key]);
					m_Jobs.Remove(key);
				}
				errors = string.Join(Environment.NewLine, offline);
			}

			if (removed.Count > 0)
				StatusItemListChanged?.Invoke(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, removed));
			if (added.Count > 0)
				StatusItemListChanged?.Invoke(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, added));
			if (errors != m_StatusErrorMessages)
			{
				m_StatusErrorMessages = errors;
				PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("StatusErrorMessages"));
			}
			Interlocked.Increment(ref m_AnswersHandedOn);
		}

		private int m_AnswersHandedOn;

		/// <summary>How many times the schedulers were asked and their answers handed to the listeners (for the host to wait on).</summary>
		public int AnswersHandedOn => Volatile.Read(ref m_AnswersHandedOn);

		/// <summary>The held job of this scheduler matching the test, or null.</summary>
		internal JobStatusItem FindJob(string SchedulerName, Func<JobStatusItem, bool> Match)
		{
			lock (m_Lock)
				return m_Jobs.Values.FirstOrDefault(j => string.Equals(j.SchedulerName, SchedulerName, StringComparison.OrdinalIgnoreCase) && Match(j));
		}

		/// <summary>Changes a held job under the lock and tells the listeners (each report is a copy, as from a scheduler).</summary>
		internal void ChangeJob(JobStatusItem Job, Action<JobStatusItem> Change)
		{
			JobStatusItem report;
			lock (m_Lock)
			{
				Change(Job);
				report = Job.Clone();
			}
			StatusItemChanged?.Invoke(report);
		}

		public void Dispose()
		{
			lock (m_Lock) m_Jobs.Clear();
			StatusItemChanged = null;
			StatusItemListChanged = null;
			PropertyChanged = null;
		}
	}
}
