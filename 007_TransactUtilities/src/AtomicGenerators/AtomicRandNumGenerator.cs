using System;

namespace Transact.Utilities.AtomicGenerators
{
    /// <summary>
    /// Hands out positive random numbers; one lock keeps the shared Random safe across threads.
    /// </summary>
    public class AtomicRandNumGenerator
    {
        private readonly Random _Random = new Random();

        public int GetRandomNumber
        {
            get
            {
                lock (_Random)
                {
                    return _Random.Next(1, int.MaxValue);
                }
            }
        }
    }
}
