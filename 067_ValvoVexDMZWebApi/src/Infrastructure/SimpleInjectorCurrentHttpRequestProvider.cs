/*
 * Exposes the current request's HttpRequestMessage by asking the Simple Injector container
 * wrapper. It also provides a configuration hook that turns on message tracking in that container.
 * Both members depend on the concrete SimpleInjectorContainer type rather than the general
 * IIocContainer.
 */
using System;
using System.Net.Http;
using System.Web.Http;
using ValvoVex.DMZ.Application.Contracts.IoC;
using ValvoVex.DMZ.WebApi.Infrastructure.IoC;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
  public class SimpleInjectorCurrentHttpRequestProvider : ICurrentHttpRequestProvider
  {
    private readonly SimpleInjectorContainer _container;

    public SimpleInjectorCurrentHttpRequestProvider(SimpleInjectorContainer container)
    {
      _container = container;
    }

    public HttpRequestMessage CurrentMessage => _container.GetCurrentHttpRequestMessage();

    /// <summary>
    /// Accepts any IIocContainer but works only with a SimpleInjectorContainer. Any other
    /// implementation throws InvalidOperationException during configuration.
    /// </summary>
    internal static void EnableHttpMessageTracking(IIocContainer container, HttpConfiguration configuration)
    {
      if (container is SimpleInjectorContainer simpleInjectorContainer)
      {
        simpleInjectorContainer.EnableHttpMessageTracking(configuration);
      }
      else
      {
        throw new InvalidOperationException("Non Simple Injector instance has been provided. If you've changed container please change current implementation");
      }
    }
  }
}
