/*
 * Before each action runs, finds every string inside the non-null action arguments and replaces it
 * with the result of SILUtility.XHTMLClean. SanitizeValue walks each value recursively: strings
 * are cleaned, arrays are rewritten in place element by element, and classes have their public
 * instance fields and properties rewritten, while non-array generic enumerables are refused. A
 * type implementing ISanitizable first cleans itself and can then skip the reflective walk or
 * exclude named members. Any failure is rethrown as an ArgumentException naming the argument, and
 * the base implementation is not reached.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.WebApi.Models;

namespace ValvoVex.DMZ.WebApi.Infrastructure.ActionFilters
{
    public class SanitizeModelStringsFilterAttribute : ActionFilterAttribute
    {
        public override Task OnActionExecutingAsync(HttpActionContext actionContext, System.Threading.CancellationToken cancellationToken)
        {
            // ToList copies the filtered pairs first because the loop writes back into
            // ActionArguments, and changing a dictionary while enumerating it directly would
            // throw.
            foreach (var kvp in actionContext.ActionArguments.Where(argKvp => argKvp.Value != null).ToList())
            {
                try
                {
                    // The result is stored back because a string argument cannot be changed in
                    // place; only arrays and class instances are mutated.
                    actionContext.ActionArguments[kvp.Key] = SanitizeValue(kvp.Value);
                }
                catch (Exception ex)
                {
                    // Messages chain outward, for example "Error sanitizing argument body: Error
                    // sanitizing property Name of class X: ...".
                    throw new ArgumentException($"Error sanitizing argument {kvp.Key}: {ex.Message}", ex);
                }
            }

            return base.OnActionExecutingAsync(actionContext, cancellationToken);
        }

        private static object SanitizeValue(object value)
        {
            if (value == null)
                return value;

            if (value is string asString)
            {
                return SanitizeStringValue(asString);
            }
            // objects that implement IEnumerable must be handled as an array to sanitize.
            var objectType = value.GetType();
            // Arrays are tested before the enumerable check because a T[] also implements
            // IEnumerable<T>, yet arrays are supported here.
            if (objectType.IsArray)
            {
                var valueArray = value as Array;
                for (var index = 0; index < valueArray.Length; index++)
                {
                    try
                    {
                        valueArray.SetValue(SanitizeValue(valueArray.GetValue(index)), index);
                    }
                    catch (Exception ex)
                    {
                        throw new ArgumentException($"Error sanitizing array element at index {index}: {ex.Message}");
                    }
                }
            }
            else if (IsGenericIEnumerable(objectType))
            {
                // Strings implement IEnumerable<char> too, which is why they are handled earlier;
                // a List<string> member fails here unless its class excludes it or disables
                // auto-sanitizing.
                throw new NotSupportedException("Cannot auto-sanitize non-array IEnumerable. Use an array instead, or implement ISanitizable on the containing class.");
            }
            else if (objectType.IsClass)
            {
                var canAutoSanitize = true;
                var propertiesToIgnore = new string[0];
                if (value is ISanitizable asSanitizable)
                {
                    // SanitizeContents runs even when CanAutoSanitize then returns false, so a
                    // type can clean its own collections and opt out of reflection.
                    asSanitizable.SanitizeContents();
                    canAutoSanitize = asSanitizable.CanAutoSanitize();
                    if (canAutoSanitize)
                    {
                        propertiesToIgnore = asSanitizable.PropertiesToIgnore();
                    }
                }

                if (canAutoSanitize)
                {
                    // Fields and properties share one ignore list, compared by exact member name.
                    var fields =
                    objectType.GetFields(BindingFlags.Public | BindingFlags.Instance).Where(f => !propertiesToIgnore.Contains(f.Name));

                    foreach (var field in fields)
                    {
                        try
                        {
                            field.SetValue(value, SanitizeValue(field.GetValue(value)));
                        }
                        catch (Exception ex)
                        {
                            throw new ArgumentException($"Error sanitizing field {field.Name} of class {objectType.Name}: {ex.Message}", ex);
                        }
                    }

                    var properties = objectType
                            .GetProperties(BindingFlags.Public | BindingFlags.Instance).Where(p => !propertiesToIgnore.Contains(p.Name));
                    foreach (var property in properties)
                    {
                        try
                        {
                            // A single getter-only public property fails the whole argument unless
                            // it is listed in PropertiesToIgnore.
                            if (!property.CanRead || !property.CanWrite)
                            {
                                throw new NotSupportedException("Cannot auto-sanitize read-only or write-only properties. Support read and write, or implement ISanitizable on the containing class.");
                            }

                            property.SetValue(value, SanitizeValue(property.GetValue(value)));
                        }
                        catch (Exception ex)
                        {
                            throw new ArgumentException($"Error sanitizing property {property.Name} of class {objectType.Name}: {ex.Message}", ex);
                        }
                    }
                }
            }

            // Value types such as int or DateTime reach here unchanged, as do classes that opted
            // out.
            return value;
        }

        private static string SanitizeStringValue(string value)
        {
            return SILUtility.XHTMLClean(value, true);
        }

        private static bool IsGenericIEnumerable(Type objectType)
        {
            // Only the generic IEnumerable<> is detected; a type implementing just the non-generic
            // IEnumerable is walked as an ordinary class.
            return objectType.GetInterfaces().Any(t => t.IsGenericType && t.GetGenericTypeDefinition() == typeof(IEnumerable<>));
        }
    }
}
