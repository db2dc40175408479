/*
 * Collects result property bags for a batch and calls c(true) on each as it is added. TakeResults
 * hands the current collection to the caller and starts a new empty one, so later additions never
 * reach the list that was taken.
 */
namespace SqlNormalization
{

    class ResultBatch : BatchBase
    {
        /// <summary>
        /// Each result must also implement IResultSetMeta, or the cast throws.
        /// </summary>
        public void AddResult(
            IPropertyBag result)
        {
            ((IResultSetMeta)result).c(true);
            this.results.Add(result);
            count++;
        }
        public ItemCollection<IPropertyBag> GetResults()
        {
            return this.results;
        }
        public ItemCollection<IPropertyBag> TakeResults()
        {
            ItemCollection<IPropertyBag> taken = this.results;
            this.results = new ItemCollection<IPropertyBag>();
            return taken;
        }
        private ItemCollection<IPropertyBag> results = new ItemCollection<IPropertyBag>();
        private int count = 0;
    }
}
