/*
 * Links BU_Indi rows that have a buchid but no lernmittel to the BU_Besta row with the same
 * buchid. Include loads each row's current lernmittel so the null test sees the stored relation.
 * Each successful link is saved at once. _beschreibung keeps "Kein Update erforderlich." unless at
 * least one link is made.
 */
using System;
using System.Linq;
using System.Reflection;

using log4net;

using EFEntities;

namespace EFDBConnection.UpdateDB {
	class _250112UpdateRelationBestaIndi
	{
		public string _beschreibung;
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		public bool ExecUpdates()
		{
			try
			{
				_beschreibung = "Kein Update erforderlich.";

				using (ModelDBInventory _myEntities = new ModelDBInventory()) 
				{
					var userList = _myEntities.BU_Users.OrderBy(o => o.id).ToList();
					var lernmittelList = _myEntities.BU_Indi.Include("lernmittel").OrderBy(o => o.buchid).ToList();
					var lernmittelItem = new est_lernmittel();
					lernmittelItem.buchid = "xyz";

					foreach (var item in lernmittelList)
					{
						if (item.lernmittel == null && !string.IsNullOrEmpty(item.buchid))
						{
							// Rows are sorted by buchid, so a new query runs only when the buchid
							// changes or the previous lookup found nothing. Example: buchids A, A,
							// B query once for A and once for B.
							if (lernmittelItem == null || lernmittelItem.buchid != item.buchid) lernmittelItem = _myEntities.BU_Besta.Where(l => l.buchid == item.buchid).FirstOrDefault();

							if (lernmittelItem != null)
							{
								item.lernmittel = lernmittelItem;
								_myEntities.SaveChanges();
								_beschreibung = "Relationen wurden Upgedated.";
							}
						}
					}

					return true;
				}
			}
			catch (Exception ex)
			{
				log.Error(ex);
				_beschreibung = ex.Message;
			}

			return false;
		}
	}
}
