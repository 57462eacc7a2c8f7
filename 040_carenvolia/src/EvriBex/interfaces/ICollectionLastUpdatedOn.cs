/*
 * Requires implementers to expose one read-only DateTime, CollectionLastUpdatedOn.
 */
using System;

namespace ca.renvolia.EvriBex.interfaces
{
    public interface ICollectionLastUpdatedOn
    {
        DateTime CollectionLastUpdatedOn { get; }
    }
}
