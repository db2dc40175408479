/*
 * Single setter that receives an int page.
 */
namespace SqlNormalization
{
    internal interface IPageSetter
    {
        void SetPage(int page);
    }
}
