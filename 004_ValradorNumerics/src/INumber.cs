namespace Valrador.Numerics
{
}
