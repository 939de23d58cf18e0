/*
 * Grants a fixed set of permission roles to three built-in accounts chosen by exact username.
 * ExecUpdates opens one ModelDBInventory context and walks every user. For each role it queries
 * BU_User_Role for a row with that roleident and the user's id, and creates the role only when
 * none is found, adding it to the user's rollen collection. "User" gets the two base roles
 * allowAusgabe and allowSuche, while "Administrator" and "Superuser" get those plus twelve more.
 * One SaveChanges at the end writes all additions, so rerunning the update adds nothing for roles
 * already stored.
 */
using System;
using System.Linq;
using System.Reflection;

using log4net;

using EFEntities;

namespace EFDBConnection.UpdateDB {
	class _221208UpdateUserRights
	{
		/// <summary>
		/// Status text for the caller. It is set to the success message even when no role was
		/// missing, and replaced by the exception message when anything throws.
		/// </summary>
		public string _beschreibung;
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
		
		/// <summary>
		/// Returns true only after the final SaveChanges succeeds. Any exception from querying or
		/// saving is logged, its message stored in _beschreibung, and false returned. Saving
		/// happens once at the end, so a failure leaves none of this run's new roles in the
		/// database.
		/// </summary>
		public bool	ExecUpdates()
		{
			try
			{
				using (ModelDBInventory _myEntities = new ModelDBInventory()) 
				{
					// ToList loads all users up front, so the loop works on a materialized list
					// while the role queries below run on the same context.
					foreach (est_Users currentUser in _myEntities.BU_Users.OrderBy(o => o.id).ToList())
					{
						// Plain string equality is case-sensitive, so "administrator" or "user" in
						// other casing gets no roles here.
						if (currentUser.username == "Administrator" || currentUser.username == "Superuser" || currentUser.username == "User")
						{
							// The query reads stored rows only, so a role added to rollen earlier
							// in this run is not found. Each roleident is checked once per user,
							// so no duplicates arise within a run. Example: if "User" already has
							// allowSuche stored but not allowAusgabe, only allowAusgabe is
							// created.
							est_User_Role aktecRoleAusgabe = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowAusgabe && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRoleAusgabe == null)
							{
								aktecRoleAusgabe = new est_User_Role();
								aktecRoleAusgabe.bemerkung = "Erlaubnis die Ausgabe zu benutzen.";
								aktecRoleAusgabe.bezeichnung = "allowAusgabe";
								aktecRoleAusgabe.roleident = (int)users.ebenen.allowAusgabe;

								// Adding to rollen is what links the new role to the user and
								// queues it for insertion at SaveChanges; it is never added to
								// BU_User_Role directly.
								currentUser.rollen.Add(aktecRoleAusgabe);
							}

							est_User_Role aktecRoleSuche = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowSuche && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRoleSuche == null)
							{
								aktecRoleSuche = new est_User_Role();
								aktecRoleSuche.bemerkung = "Erlaubnis die Suche zu benutzen.";
								aktecRoleSuche.bezeichnung = "allowSuche";
								aktecRoleSuche.roleident = (int)users.ebenen.allowSuche;

								currentUser.rollen.Add(aktecRoleSuche);
							}
						}

						// Administrator and Superuser pass both conditions, so they receive the
						// two base roles above and the twelve roles below; "User" stops after the
						// first block.
						if (currentUser.username == "Administrator" || currentUser.username == "Superuser")
						{
							est_User_Role aktecRoleOrt = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowOrte && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRoleOrt == null)
							{
								aktecRoleOrt = new est_User_Role();
								aktecRoleOrt.bemerkung = "Erlaubnis die Orte zu benutzen.";
								aktecRoleOrt.bezeichnung = "allowOrte";
								aktecRoleOrt.roleident = (int)users.ebenen.allowOrte;

								currentUser.rollen.Add(aktecRoleOrt);
							}

							est_User_Role aktecRoleAusgemustert= _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowAusgemustert && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRoleAusgemustert == null)
							{
								aktecRoleAusgemustert = new est_User_Role();
								aktecRoleAusgemustert.bemerkung = "Erlaubnis die Wiederherstellung zu benutzen.";
								aktecRoleAusgemustert.bezeichnung = "allowAusgemustert";
								aktecRoleAusgemustert.roleident = (int)users.ebenen.allowAusgemustert;

								currentUser.rollen.Add(aktecRoleAusgemustert);
							}

							est_User_Role aktecRoleLogbuch = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowLogbuch && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRoleLogbuch == null)
							{
								aktecRoleLogbuch = new est_User_Role();
								aktecRoleLogbuch.bemerkung = "Erlaubnis das Logbuch zu benutzen.";
								aktecRoleLogbuch.bezeichnung = "allowLogbuch";
								aktecRoleLogbuch.roleident = (int)users.ebenen.allowLogbuch;

								currentUser.rollen.Add(aktecRoleLogbuch);
							}

							est_User_Role aktecRoleDesignert = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowDesigner && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRoleDesignert == null)
							{
								aktecRoleDesignert = new est_User_Role();
								aktecRoleDesignert.bemerkung = "Erlaubnis den Designer zu benutzen.";
								aktecRoleDesignert.bezeichnung = "allowDesigner";
								aktecRoleDesignert.roleident = (int)users.ebenen.allowDesigner;

								currentUser.rollen.Add(aktecRoleDesignert);
							}

							est_User_Role aktecRolePakete = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowPakete && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRolePakete == null)
							{
								aktecRolePakete = new est_User_Role();
								aktecRolePakete.bemerkung = "Erlaubnis die Pakete zu benutzen.";
								aktecRolePakete.bezeichnung = "allowPakete";
								aktecRolePakete.roleident = (int)users.ebenen.allowPakete;
								// Only this role also sets its users reference directly; the
								// others are linked through currentUser.rollen alone.
								aktecRolePakete.users = currentUser;

								currentUser.rollen.Add(aktecRolePakete);
							}

							est_User_Role aktecRoleGruppen = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowGruppen && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRoleGruppen == null)
							{
								aktecRoleGruppen = new est_User_Role();
								aktecRoleGruppen.bemerkung = "Erlaubnis die Gruppen zu benutzen.";
								aktecRoleGruppen.bezeichnung = "allowGruppen";
								aktecRoleGruppen.roleident = (int)users.ebenen.allowGruppen;

								currentUser.rollen.Add(aktecRoleGruppen);
							}

							est_User_Role aktecRoleDrucklisten = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowDrucklisten && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRoleDrucklisten == null)
							{
								aktecRoleDrucklisten = new est_User_Role();
								aktecRoleDrucklisten.bemerkung = "Erlaubnis die Drucklisten zu benutzen.";
								aktecRoleDrucklisten.bezeichnung = "allowDrucklisten";
								aktecRoleDrucklisten.roleident = (int)users.ebenen.allowDrucklisten;

								currentUser.rollen.Add(aktecRoleDrucklisten);
							}

							est_User_Role aktecRoleBestand = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowBestand && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRoleBestand == null)
							{
								aktecRoleBestand = new est_User_Role();
								aktecRoleBestand.bemerkung = "Erlaubnis den Bestand zu verwalten.";
								aktecRoleBestand.bezeichnung = "allowBestand";
								aktecRoleBestand.roleident = (int)users.ebenen.allowBestand;

								currentUser.rollen.Add(aktecRoleBestand);
							}

							est_User_Role aktecRoleISBN = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowISBN && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRoleISBN == null)
							{
								aktecRoleISBN = new est_User_Role();
								aktecRoleISBN.bemerkung = "Erlaubnis den ISBN-Suchlauf zu starten.";
								aktecRoleISBN.bezeichnung = "allowISBN";
								aktecRoleISBN.roleident = (int)users.ebenen.allowISBN;

								currentUser.rollen.Add(aktecRoleISBN);
							}

							est_User_Role aktecRoleInventur = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowInventur && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRoleInventur == null)
							{
								aktecRoleInventur = new est_User_Role();
								aktecRoleInventur.bemerkung = "Erlaubnis die Inventur zu benutzen.";
								aktecRoleInventur.bezeichnung = "allowInventur";
								aktecRoleInventur.roleident = (int)users.ebenen.allowInventur;

								currentUser.rollen.Add(aktecRoleInventur);
							}

							est_User_Role aktecAllowPreisUpdate = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowPreisUpdate && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecAllowPreisUpdate == null)
							{
								aktecAllowPreisUpdate = new est_User_Role();
								aktecAllowPreisUpdate.bemerkung = "Erlaubnis Preisupdate zu benutzen.";
								aktecAllowPreisUpdate.bezeichnung = "allowPreisUpdate";
								aktecAllowPreisUpdate.roleident = (int)users.ebenen.allowPreisUpdate;

								currentUser.rollen.Add(aktecAllowPreisUpdate);
							}

							est_User_Role aktecAllowDrucklistenDB = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowDrucklistenDB && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecAllowDrucklistenDB == null)
							{
								aktecAllowDrucklistenDB = new est_User_Role();
								aktecAllowDrucklistenDB.bemerkung = "Erlaubnis DrucklistenDB zu benutzen.";
								aktecAllowDrucklistenDB.bezeichnung = "allowDrucklistenDB";
								aktecAllowDrucklistenDB.roleident = (int)users.ebenen.allowDrucklistenDB;

								currentUser.rollen.Add(aktecAllowDrucklistenDB);
							}
						}
					}

					// The message is assigned before saving; if SaveChanges throws, the catch
					// block overwrites it.
					_beschreibung = "Neue Rechte wurden erstellt.";
					// Writes every role queued for every matching user in one call. With nothing
					// missing it writes nothing, and the method still returns true.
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
