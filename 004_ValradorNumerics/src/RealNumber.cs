/*
 * RealNumber adds no members of its own, so all its behavior comes from NumberBase.
 */
namespace Valrador.Numerics
{
    public class RealNumber : NumberBase
    {



    }
}
