namespace Valrador.Numerics
{
    /// <summary>
    /// Provides the base for number objects in the mathematics framework.
    /// </summary>
    public abstract class NumberBase : MathObject
    {
    }
}
