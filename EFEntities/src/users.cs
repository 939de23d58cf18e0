namespace EFEntities
{
    /// <summary>
    /// Role idents (est_User_Role.roleident) of the permission levels that the rights updates
    /// seed; the numbers are the ones the program's menus check.
    /// </summary>
    public static class users
    {
        public enum ebenen
        {
            allowAusgabe = 8,
            allowSuche = 9,
            allowOrte = 10,
            allowAusgemustert = 11,
            allowLogbuch = 12,
            allowDesigner = 13,
            allowPakete = 14,
            allowGruppen = 15,
            allowDrucklisten = allowGruppen,
            allowSaveLernmittel = 16,
            allowBestand = 17,
            allowISBN = 18,
            allowInventur = 19,
            allowPreisUpdate = 20,
            allowDrucklistenDB = 21,
        }
    }
}
