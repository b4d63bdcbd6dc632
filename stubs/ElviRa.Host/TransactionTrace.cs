// Stand-in for the host's transaction trace contract (ElviRa.EventTracing.TransactionTrace):
// 004's NewRelicTransactionTrace implements it; the host hands one to AssetRepository.
namespace ElviRa.EventTracing
{
    public interface TransactionTrace
    {
        void AddContext(string key, object value);
    }
}
