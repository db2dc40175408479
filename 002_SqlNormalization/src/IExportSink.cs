/*
 * A single Export call that takes two Certificate values, two strings, a string list, bytes and a
 * list of byte blocks.
 */
using System.Collections.Generic;
namespace SqlNormalization
{
    internal interface IExportSink
    {
        void Export(Certificate certificate, Certificate issuerCertificate, string name, string value, List<string> items, byte[] data, List<byte[]> blocks);
    }
}
