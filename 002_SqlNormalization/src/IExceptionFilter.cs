/*
 * Tests whether an Exception should be handled, and handles it.
 */
using System;
namespace SqlNormalization
{
    internal interface IExceptionFilter
    {
        bool ShouldHandle(Exception error);

        void Handle(Exception error);
    }
}
