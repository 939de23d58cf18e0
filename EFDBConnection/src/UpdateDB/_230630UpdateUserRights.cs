/*
 * Grants twelve permission roles to the account whose lowercased username is "user". ExecUpdates
 * opens one ModelDBInventory context and walks every user. For each role it queries BU_User_Role
 * for a row with that roleident and the user's id, and adds a new role to the user's rollen
 * collection only when none exists. The set equals what _221208UpdateUserRights grants
 * Administrator and Superuser, minus allowAusgemustert and allowDesigner. One SaveChanges at the
 * end writes all additions, and a rerun adds nothing for roles already stored.
 */
using System;
using System.Linq;
using System.Reflection;

using log4net;

using EFEntities;

namespace EFDBConnection.UpdateDB {
	class _230630UpdateUserRights
	{
		/// <summary>
		/// Status text for the caller. It holds the success message, set even when nothing was
		/// missing, or the exception message after a failure.
		/// </summary>
		public string _beschreibung;
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// Returns true once the final SaveChanges succeeds. Any exception is logged, its message
		/// stored in _beschreibung, and false returned, with no roles from this run saved.
		/// </summary>
		public bool ExecUpdates()
		{
			try
			{
				using (ModelDBInventory _myEntities = new ModelDBInventory())
				{
					// ToList materializes all users first, so the per-role queries below can run
					// on the same context during the loop.
					foreach (est_Users currentUser in _myEntities.BU_Users.OrderBy(o => o.id).ToList())
					{
						// ToLower makes the match ignore case, so "User" and "USER" both qualify.
						// A null username makes ToLower throw, which ends the whole run in the
						// catch block.
						if (currentUser.username.ToLower() == "user")
						{
							// The query sees stored rows only, but each roleident is checked once
							// per user, so no duplicates arise. Example: if the user already has
							// allowAusgabe, allowSuche and allowOrte stored, only the other nine
							// roles are created.
							est_User_Role aktecRoleAusgabe = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowAusgabe && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRoleAusgabe == null)
							{
								aktecRoleAusgabe = new est_User_Role();
								aktecRoleAusgabe.bemerkung = "Erlaubnis die Ausgabe zu benutzen.";
								aktecRoleAusgabe.bezeichnung = "allowAusgabe";
								aktecRoleAusgabe.roleident = (int)users.ebenen.allowAusgabe;

								// Adding to rollen links the new role to the user and queues it
								// for insertion at SaveChanges.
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

							est_User_Role aktecRoleOrt = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowOrte && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRoleOrt == null)
							{
								aktecRoleOrt = new est_User_Role();
								aktecRoleOrt.bemerkung = "Erlaubnis die Orte zu benutzen.";
								aktecRoleOrt.bezeichnung = "allowOrte";
								aktecRoleOrt.roleident = (int)users.ebenen.allowOrte;

								currentUser.rollen.Add(aktecRoleOrt);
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

							est_User_Role aktecRolePakete = _myEntities.BU_User_Role.Where(o => o.roleident == (int)users.ebenen.allowPakete && o.users.id == currentUser.id).FirstOrDefault();
							if (aktecRolePakete == null)
							{
								aktecRolePakete = new est_User_Role();
								aktecRolePakete.bemerkung = "Erlaubnis die Pakete zu benutzen.";
								aktecRolePakete.bezeichnung = "allowPakete";
								aktecRolePakete.roleident = (int)users.ebenen.allowPakete;
								// Only this role also sets its users reference directly; the rest
								// rely on the rollen collection.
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

					// Assigned before saving; the catch block replaces it if SaveChanges throws.
					_beschreibung = "Neue Rechte wurden erstellt.";
					// Writes every role queued for the matching user in one call; with nothing
					// missing it writes nothing and still returns true.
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
