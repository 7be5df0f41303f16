using MathNet.Numerics.Random;

namespace ZenvoNix
{
    /// <summary>
    /// The MT19937 uniform generator, handed on to MathNet.Numerics' MersenneTwister.
    /// </summary>
    public class CMersenne
    {
        private MersenneTwister generator = new MersenneTwister(5489);

        public void init_genrand(uint s)
        {
            generator = new MersenneTwister(unchecked((int) s));
        }

        /// <summary>
        /// A 32-bit integer; genrand_real2 is this integer times 2^-32.
        /// </summary>
        public uint genrand_int32()
        {
            return (uint) (generator.NextDouble() * 4294967296.0);
        }

        /// <summary>
        /// A uniform deviate in [0,1).
        /// </summary>
        public double genrand_real2()
        {
            return generator.NextDouble();
        }
    }
}
