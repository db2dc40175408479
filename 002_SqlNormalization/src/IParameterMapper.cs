/*
 * Maps an IDictionary of values to an EncryptionHelper.ParameterSet.
 */
using System.Collections;
namespace SqlNormalization
{
    public interface IParameterMapper
    {
        EncryptionHelper.ParameterSet Map(IDictionary values);
    }
}
