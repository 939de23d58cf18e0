namespace EFEntities
{
}
