namespace ZenvoNix
{
    /// <summary>
    /// How the population's second moments are decomposed.
    /// </summary>
    public enum EnumSecondMoments
    {
        DecompositionSVD
    }
}
