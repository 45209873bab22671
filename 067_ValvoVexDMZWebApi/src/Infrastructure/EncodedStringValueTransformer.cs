/*
 * Registers an AutoMapper value transformer that passes every mapped string member through
 * SILUtility.XHTMLUnClean, with nulls passed through unchanged.
 */
using AutoMapper;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public static class EncodedStringValueTransformer
    {
        public static void RegisterEncodedStringValueTransformer<TSource, TDestination>(this IMappingExpression<TSource, TDestination> mappingConfig)
        {
            mappingConfig.ValueTransformers.Add<string>(s => HtmlDecode(s));
        }

        private static string HtmlDecode(string value) => value == null ? null : SILUtility.XHTMLUnClean(value);
    }
}
