namespace Feb
{
    /// <summary>
    /// The engine's state that Module1's routines keep between calls.
    /// </summary>
    public class CEngine
    {
        // Golden-section constants, set by Module1.golden on its first call.
        public double golden_p;
        public double golden_p1;
        public double golden_p2;
    }
}
