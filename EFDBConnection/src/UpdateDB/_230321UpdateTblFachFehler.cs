/*
 * Merges Fach rows that share a bezeichnung into the first of them. Sorting by bezeichnung puts
 * duplicates next to each other, and the first row of each run becomes masterItem. Each later
 * duplicate has its BU_Besta rows pointed at the master, is removed, and is saved at once.
 * Example: names A, A, B keep the first A, delete the second A, then make B the master.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

using log4net;

using EFEntities;

namespace EFDBConnection.UpdateDB {

	public class _230321UpdateTblFachFehler
	{
		public string _beschreibung;
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		public bool	ExecUpdates()
		{
			try
			{
				using (ModelDBInventory _myEntities = new ModelDBInventory())
				{
					List<est_Fach> allList = _myEntities.BU_Fach.OrderBy(o => o.bezeichnung).ToList();
					est_Fach masterItem = null;

					foreach (var item in allList)
					{
						if (masterItem == null)
						{
							masterItem = item;
						}
						else
						{
							if (masterItem.bezeichnung == item.bezeichnung)
							{
								// erstmal die datensaetze der fehlerhafte faecher bearbeiten
								var adjList = _myEntities.BU_Besta.Where(o => o.fach.bezeichnung == masterItem.bezeichnung).ToList();
								// The query matches by bezeichnung, so it reassigns rows already
								// on the master as well as those on the duplicate.
								foreach (var adjItem in adjList)
								{
									adjItem.fach = masterItem;
								}
								_myEntities.BU_Fach.Remove(item);
								_myEntities.SaveChanges();
							}
							else
							{
								masterItem = item;
							}
						}
					}

					_beschreibung = "TabelleFachIsCompressed";
					_myEntities.SaveChanges();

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
