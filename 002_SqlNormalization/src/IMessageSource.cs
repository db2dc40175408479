/*
 * Message catalog returning an ArrayList per key, text with a default, all keys and a language.
 */
using System.Collections;
namespace SqlNormalization
{
    internal interface IMessageSource
    {
        System.Collections.ArrayList GetMessages(string key);

        string GetMessage(string key, string defaultText);

        string[] GetKeys();

        string GetLanguage();
    }
}
