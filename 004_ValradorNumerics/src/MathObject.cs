namespace Valrador.Numerics
{
    /// <summary>
    /// Provides the base for objects in the mathematics framework.
    /// </summary>
    public abstract class MathObject
    {
    }
}
