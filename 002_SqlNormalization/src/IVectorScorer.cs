/*
 * Predicts one double from a double feature array.
 */
namespace SqlNormalization
{
    internal interface IVectorScorer
    {
        double Predict(double[] features);
    }
}
