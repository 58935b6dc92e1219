/*
 * Holds an extra rental cost as either a quantity or a flat rate; the constructor rejects negative
 * values and rejects both being above zero, while both zero is accepted.
 */
using System;

namespace Nortavex.Business.Sales.Rental
{
    public struct AdditionalCosts
    {
        public readonly decimal Quantity;
        public readonly decimal FlatRate;

        public AdditionalCosts(decimal quantity, decimal flatRate)
        {
            if (quantity < 0 || flatRate < 0)
            {
                throw new ArgumentException("Additional costs cannot be negative");
            }

            if (quantity > 0 && flatRate > 0)
            {
                throw new ArgumentException("Additional costs should be either quantity or flat rate");
            }

            Quantity = quantity;
            FlatRate = flatRate;
        }
    }
}
