/*
 * Page index getter and setter, plus AddCondition and GetConditions for join conditions.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IPageState
    {
        int GetPageIndex();

        void SetPageIndex(int index);

        void AddCondition(IJoinCondition condition);

        ItemCollection<IJoinCondition> GetConditions();
    }
}
