/*
 * Grants allowSaveLernmittel to the accounts whose lowercased username is "administrator" or
 * "superuser", skipping any that already have it in BU_User_Role. A new role is added through the
 * user's rollen collection and written by one final SaveChanges. On failure the exception is
 * logged, its message stored in _beschreibung, and false returned.
 */
using System;
using System.Linq;
using System.Reflection;

using log4net;

using EFEntities;

namespace EFDBConnection.UpdateDB {
	class _241009UpdateUserRights
	{
		public string _beschreibung;
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		public bool ExecUpdates()
		{
			try
			{
				using (ModelDBInventory _myEntities = new ModelDBInventory()) 
				{
					foreach (est_Users currentUser in _myEntities.BU_Users.OrderBy(o => o.id).ToList())
					{
						// A null username makes ToLower throw and ends the run in the catch block
						// before anything is saved.
						if (currentUser.username.ToLower() == "administrator" || currentUser.username.ToLower() == "superuser")
						{
							est_User_Role aktecRoleSaveLernmittel = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowSaveLernmittel && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRoleSaveLernmittel == null)
							{
								aktecRoleSaveLernmittel = new est_User_Role();
								aktecRoleSaveLernmittel.bemerkung = "Erlaubnis Lernmittel zu speichern.";
								aktecRoleSaveLernmittel.bezeichnung = "allowSaveLernmittel";
								aktecRoleSaveLernmittel.roleident = (int)users.ebenen.allowSaveLernmittel;

								currentUser.rollen.Add(aktecRoleSaveLernmittel);
							}
						}
					}

					_beschreibung = "Neue Rechte wurden erstellt.";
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
