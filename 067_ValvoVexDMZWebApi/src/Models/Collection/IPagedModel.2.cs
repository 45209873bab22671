/*
 * Marks a model that carries paging information.
 */
namespace ValvoVex.DMZ.WebApi.Models.Collection
{
    public interface IPagedModel
    {
        PagingInfoModel Paging { get; set; }
    }
}
