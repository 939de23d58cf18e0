namespace InventoryBibliothek
{
    /// <summary>
    /// Base of the navigator and inventory objects: Id, Bezeichnung and Index come from the ASV
    /// client's InvBase, this adds the change and selection state.
    /// </summary>
    public class InvBase : ASVApiClient.InvBase
    {
        public bool hasChanges { get; set; }

        public virtual bool isSelected { get; set; }
    }
}
