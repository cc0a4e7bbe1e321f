// Stand-in for the maker's base library SPICommonLib4 (class SPICommon): the product names shown for a product id.
// Not the maker's code: each id this stand-in knows gets a plain name of its own.
namespace SPICommonLib4
{
	public partial class SPICommon
	{
		/// <summary>The name shown for a product id; "" for an id the stand-in does not know.</summary>
		public string SPI_ProductNameFromId(ProductIds ProductId)
		{
			switch (ProductId)
			{
				case ProductIds.SPISync: return "SPI Sync";
				case ProductIds.SPISyncWeb: return "SPI Sync Web";
				case ProductIds.MFTHub: return "MFT Hub";
				case ProductIds.CollectionExportTelerik: return "Collection Export";
				default: return "";
			}
		}

		/// <summary>The product's name followed by the running product version held by this instance, e.g. "MFT Hub 1.0.0".</summary>
		public string SPI_ProductNameAndVersionFromId(ProductIds ProductId)
		{
			string name = SPI_ProductNameFromId(ProductId);
			return name == "" || string.IsNullOrEmpty(ProductVersion) ? name : name + " " + ProductVersion;
		}
	}
}
