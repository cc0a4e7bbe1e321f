// Stand-in for the maker's service set library (SPIComServiceSetLib) and its configuration library
// (SPIComConfigLib): the schedulers of one product and their service configuration, from the stand-in's data.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using SPICommonLib4;
using SPIEnumLib;
using SPIStatusMonLib;

namespace SPIComServiceSetLib
{
	/// <summary>The schedulers (services) of one product.</summary>
	public class ComServiceSet
	{
		private readonly StatusMon m_Owner;
		private readonly List<ComServiceItem> m_Services = new List<ComServiceItem>();

		internal ComServiceSet(StatusMon Owner, SPICommon.ProductIds ProductId, StandInData Data)
		{
			m_Owner = Owner;
			this.ProductId = ProductId;
			clsSPIComConfig = new SPIComConfigLib.SPIComConfig(ProductId, Data.ServiceConfigs);
			foreach (SchedulerData sched in Data.Schedulers.Where(s => s.ProductId == ProductId))
				FindOrAddService(sched);
		}

		public SPICommon.ProductIds ProductId { get; }

		public SPIComConfigLib.SPIComConfig clsSPIComConfig { get; }

		public List<ComServiceItem> Services
		{
			get { lock (m_Services) return new List<ComServiceItem>(m_Services); }
		}

		/// <summary>The scheduler of that computer name, whatever its case; null when there is none.</summary>
		public ComServiceItem FindServiceByComputerName(string ComputerName)
		{
			lock (m_Services)
				return m_Services.FirstOrDefault(s => string.Equals(s.ComputerName, ComputerName, StringComparison.OrdinalIgnoreCase));
		}

		internal ComServiceItem FindOrAddService(SchedulerData Sched)
		{
			lock (m_Services)
			{
				ComServiceItem item = FindServiceByComputerName(Sched.Name);
				if (item == null)
				{
					item = new ComServiceItem(m_Owner, Sched.Name, ProductId);
					m_Services.Add(item);
				}
				item.Update(Sched);
				return item;
			}
		}
	}

	/// <summary>One scheduler: its state from the data file. Its commands are in ComServiceItem.Commands.cs.</summary>
	public partial class ComServiceItem
	{
		private readonly StatusMon m_Owner;

		internal ComServiceItem(StatusMon Owner, string ComputerName, SPICommon.ProductIds ProductId)
		{
			m_Owner = Owner;
			this.ComputerName = ComputerName;
			this.ProductId = ProductId;
		}

		public string ComputerName { get; }
		public SPICommon.ProductIds ProductId { get; }
		public Guid DBGuid { get; private set; }
		public bool IsOnline { get; private set; }
		/// <summary>Most log records one answer carries.</summary>
		public int PageSize { get; private set; }
		/// <summary>The scheduler's element in the data file, for the command handlers that read more of it.</summary>
		internal XElement Data { get; private set; }

		internal void Update(SchedulerData Sched)
		{
			DBGuid = Sched.DBGuid;
			IsOnline = Sched.Online;
			PageSize = Sched.PageSize;
			Data = Sched.Data;
		}
	}
}

namespace SPIComConfigLib
{
	/// <summary>The service configurations of one product, by computer name.</summary>
	public class SPIComConfig
	{
		private readonly List<ServiceConfig> m_Configs = new List<ServiceConfig>();

		internal SPIComConfig(SPICommon.ProductIds ProductId, IEnumerable<XElement> Configs)
		{
			this.ProductId = ProductId;
			foreach (XElement cfg in Configs)
			{
				if (SPIStatusMonLib.StandInData.ParseEnum((string)cfg.Attribute("Product"), ProductId) != ProductId) continue;
				m_Configs.Add(new ServiceConfig
				{
					ComputerName = (string)cfg.Attribute("ComputerName") ?? "",
					TracePath = (string)cfg.Attribute("TracePath") ?? "",
					TraceTrayApp = (bool?)cfg.Attribute("TraceTrayApp") ?? false,
					TraceClientWrap = (bool?)cfg.Attribute("TraceClientWrap") ?? false,
				});
			}
		}

		public SPICommon.ProductIds ProductId { get; }

		/// <summary>The configuration of that computer; a new one (with no tracing) when there is none.</summary>
		public ServiceConfig FindOrCreateServiceConfig(string ComputerName, string Address, MFTEnums.AgentConfig_Flags Flags, MFTEnums.BindingTypes BindingType,
			MFTEnums.EncryptionTypes EncryptionType, int Port, MFTEnums.Server_ServiceConfigsFlags ServiceConfigsFlags)
		{
			lock (m_Configs)
			{
				ServiceConfig cfg = m_Configs.FirstOrDefault(c => string.Equals(c.ComputerName, ComputerName, StringComparison.OrdinalIgnoreCase));
				if (cfg == null)
				{
					cfg = new ServiceConfig { ComputerName = ComputerName };
					m_Configs.Add(cfg);
				}
				return cfg;
			}
		}
	}

	public class ServiceConfig
	{
		public string ComputerName { get; set; } = "";
		/// <summary>Folder for the log; empty keeps the current one.</summary>
		public string TracePath { get; set; } = "";
		public bool TraceTrayApp { get; set; }
		public bool TraceClientWrap { get; set; }
	}
}
