/*
 * Pool of IRowBuffer pages: initialize with a size and columns, acquire, return, submit, wait for
 * a page by index, test for ready pages, and reset.
 */
namespace SqlNormalization
{
    internal interface ISessionPool
    {
        void Initialize(int size, string[] columns);

        IRowBuffer AcquirePage();

        void ReturnPage(IRowBuffer page);

        IRowSource WaitForPage(int index);

        bool HasReadyPages();

        void SubmitPage(IRowBuffer page);

        void Reset();
    }
}
