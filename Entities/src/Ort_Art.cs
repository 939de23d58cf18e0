/*
 * An InvBase with nothing added; the empty constructor relies on InvBase alone.
 */
namespace Entities
{
    public class Ort_Art : InventoryBibliothek.InvBase
    {
        public Ort_Art()
        {

        }
    }
}
