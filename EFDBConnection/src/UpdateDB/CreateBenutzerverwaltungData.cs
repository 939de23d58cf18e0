using System.Data;
using System.Linq;
using System.Reflection;

using log4net;

using EFEntities;
using InventoryBibliothek;

namespace EFDBConnection.UpdateDB
{
	/// <summary>
	/// Wird nur einmalig verwendet!
	/// </summary>
	class CreateBenutzerverwaltungData
	{
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// Runs once per database: if a user named "User" already exists, it returns without
		/// changes. All three users are saved in one SaveChanges, so finding "User" means the other
		/// two were saved as well.
		/// </summary>
		public void ExecCreateBenutzerverwaltungData()
		{
			// ##################################################################################
			// ##################################################################################
			// Definition der Stammrollen, Benutzer und Adminrollen und -role

			using (ModelDBInventory context = new ModelDBInventory())
			{
				//--------------------------------------------------------------------------------------------
				// Erster Admin ------------------------------------------------------------------------------
				// Superadmin muss existieren damit die anderen Benutzergruppen für den Login zur Verfügung stehen

				//--Erstanlage Superadmin 
				if (context.BU_Users.Where(s => s.username == "User").FirstOrDefault() != null)
				{
					// User Administration Einstellungen sind schon vorhanden. Also wieder raus.
					return;
				}

				est_Users contAdmin = new est_Users();
				contAdmin.username = "Administrator";
				// Temporär: Nur der User kennt später das Passwort
				contAdmin.passwort = InvEncryption.secEncryptString("admin"); // verschlüsselt

				// Adminrollen
				RollenAdminErzeugen(contAdmin);

				// allowDatabaseAdmin
				est_User_Role roleALD = new est_User_Role();
				// roleident stores the int value of the enum and bezeichnung stores its name.
				// Renumbering or renaming an enuRoles member changes what existing role records
				// mean.
				roleALD.roleident = (int)enuRoles.allowDatenbank; // eine eindeutige ID-Nummer bekommt jede neue Rolle zugewiesen.
				roleALD.bezeichnung = enuRoles.allowDatenbank.ToString();
				roleALD.bemerkung = "Erlaubnis die Datenbank zu konfigurieren.";
				contAdmin.rollen.Add(roleALD);

				// allowLogin
				est_User_Role roleALN = new est_User_Role();
				roleALN.roleident = (int)enuRoles.allowLogIn; // eine eindeutige ID-Nummer bekommt jede neue Rolle zugewiesen.
				roleALN.bezeichnung = enuRoles.allowLogIn.ToString();
				roleALN.bemerkung = "Erlaubnis den LogIn zu konfigurieren.";
				contAdmin.rollen.Add(roleALN);

				context.BU_Users.Add(contAdmin);

				// allowUsage (Admin und 2. User)
				est_User_Role roleAB = new est_User_Role();
				// The administrator was already added to the context above. Change tracking still
				// finds this role, added afterwards, when SaveChanges runs.
				roleAB.roleident = (int)enuRoles.allowUsage; // eine eindeutige ID-Nummer bekommt jede neue Rolle zugewiesen.
				roleAB.bezeichnung = enuRoles.allowUsage.ToString();
				roleAB.bemerkung = "Erlaubnis zur Benutzung des Programms.";
				contAdmin.rollen.Add(roleAB);

				// 2. User

				est_Users contOhneRoleLogin = new est_Users();
				contOhneRoleLogin.username = "User";
				contOhneRoleLogin.passwort = InvEncryption.secEncryptString("user"); // verschlüsselt

				// Cross Referenz 
				contOhneRoleLogin.rollen.Add(roleAB);

				// roleAB is the same object in both users' rollen, so it is inserted once and
				// shared. A new object would create a second allowUsage record.
				context.BU_Users.Add(contOhneRoleLogin);

				// 3. Superuser - Adminrollen ohne Datenbank- und LogIn-Rolle

				est_Users contSuperAdmin = new est_Users();
				contSuperAdmin.username = "Superuser";
				contSuperAdmin.passwort = InvEncryption.secEncryptString("user"); // verschlüsselt

				// Each call builds new role objects, so the superuser's four roles are separate
				// records from the administrator's.
				RollenAdminErzeugen(contSuperAdmin);

				context.BU_Users.Add(contSuperAdmin);
				//--------------------------------------------------------

				context.SaveChanges();

				log.Info("Benutzerverwaltung: Initialdaten eingefügt!");
			}
		}

		/// <summary>
		/// Adds four new admin roles (viewPersonalInfo, allowAdministration, allowMahnwesen,
		/// allowOptionen) to the given user. Nothing is saved here.
		/// </summary>
		private static void RollenAdminErzeugen(est_Users userAd)
		{
			// viewPersonalInfo
			est_User_Role roleTPAd = new est_User_Role();
			roleTPAd.roleident = (int)enuRoles.viewPersonalInfo; // eine eindeutige ID-Nummer bekommt jede neue Rolle zugewiesen.
			roleTPAd.bezeichnung = enuRoles.viewPersonalInfo.ToString();
			roleTPAd.bemerkung = "Persönliche Informationen einsehen.";
			userAd.rollen.Add(roleTPAd);

			// allowAdmin
			est_User_Role roleALAd = new est_User_Role();
			roleALAd.roleident = (int)enuRoles.allowAdministration; // eine eindeutige ID-Nummer bekommt jede neue Rolle zugewiesen.
			roleALAd.bezeichnung = enuRoles.allowAdministration.ToString();
			roleALAd.bemerkung = "Erlaubnis Inventory zu administrieren.";
			userAd.rollen.Add(roleALAd);

			// allowMahnwesen
			est_User_Role roleALMw = new est_User_Role();
			roleALMw.roleident = (int)enuRoles.allowMahnwesen; // eine eindeutige ID-Nummer bekommt jede neue Rolle zugewiesen.
			roleALMw.bezeichnung = enuRoles.allowMahnwesen.ToString();
			roleALMw.bemerkung = "Erlaubnis das Mahnwesen zu benutzen.";
			userAd.rollen.Add(roleALMw);

			// allowOptionen
			est_User_Role roleALOpt = new est_User_Role();
			roleALOpt.roleident = (int)enuRoles.allowOptionen; // eine eindeutige ID-Nummer bekommt jede neue Rolle zugewiesen.
			roleALOpt.bezeichnung = enuRoles.allowOptionen.ToString();
			roleALOpt.bemerkung = "Erlaubnis die Optionen zu benutzen.";
			userAd.rollen.Add(roleALOpt);
		}

	}
}
