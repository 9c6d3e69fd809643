/*
 * Holds a cached value with a count of current users. GetDisposableUsageSignal returns an
 * ExplicitLifeCycle whose first action adds a user and whose second removes one. When the count
 * drops to zero and NullifyOnUsageSignalEnd is set, Value is cleared to null. A removal with no
 * matching add also clamps the count at zero and clears Value.
 */
namespace BelneVel;

public class SignifiedUsageCache<CacheType>
    where CacheType : class
{
    public bool IsUsageSignified => UsageSignalCount > 0;
    public CacheType Value;
    public bool NullifyOnUsageSignalEnd;
    private int UsageSignalCount = 0;

    public SignifiedUsageCache(CacheType value, bool nullifyOnUsageSignalEnd)
    {
        Value = value;
        NullifyOnUsageSignalEnd = nullifyOnUsageSignalEnd;
    }

    private void IncrementUsageSignalCount()
    {
        UsageSignalCount++;
    }

    private void DecrementUsageSignalCount()
    {
        if ((--UsageSignalCount) <= 0)
        {
            UsageSignalCount = 0;

            if (NullifyOnUsageSignalEnd)
            {
                Value = null;
            }
        }
    }

    public ExplicitLifeCycle GetDisposableUsageSignal()
    {
        return new ExplicitLifeCycle(() =>
        {
            IncrementUsageSignalCount();
        },
        () =>
        {
            DecrementUsageSignalCount();
        });
    }
}
