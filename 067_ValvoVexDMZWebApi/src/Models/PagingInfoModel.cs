/*
 * Paging details for a list response, with the page count worked out from TotalItems and PerPage.
 */
using System;

namespace ValvoVex.DMZ.WebApi.Models
{
    public class PagingInfoModel
    {
        public int Page { get; set; }

        public int PerPage { get; set; }

        public long TotalItems { get; set; }

        public int TotalPages
        {
            get
            {
                // Zero items still report one page, so an empty list reads as "page 1 of 1".
                if (TotalItems == 0)
                {
                    return 1;
                }

                // Rounds up to count a partial last page, e.g. 45 items at 20 per page gives 2.25,
                // which becomes 3.
                return (int)Math.Ceiling((double)TotalItems / PerPage);
            }
        }
    }
}
