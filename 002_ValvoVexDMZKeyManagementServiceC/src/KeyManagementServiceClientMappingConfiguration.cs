/*
 * Registers AutoMapper conversions between the Thrift key-management API types and the
 * application's key-rotation DTOs and schedule. The constructor registers every map once, when the
 * profile is built. Thrift timestamps arrive as long values, which are turned into DateTime
 * through DateTime.FromBinary.
 */
using System.Collections.Generic;
using System.Linq;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;

using DMZKeyManagementService = ValvoVex.DMZ.KeyManagementService.Api;

namespace ValvoVex.DMZ.KeyManagementServiceClient
{
    public class KeyManagementServiceClientMappingConfiguration : AutoMapper.Profile
    {
        #region Constructors

        public KeyManagementServiceClientMappingConfiguration()
        {
            KeyManagementThriftMappings();
        }

        #endregion
        #region Private Methods

        private void KeyManagementThriftMappings()
        {
            //--- To the app
            this.CreateMap<DMZKeyManagementService.KeyRotationResponseEstimateDetails, KeyRotationEstimateDetailsDto>()
                .ForMember(f => f.TimeStarted, m => m.MapFrom(t => System.DateTime.FromBinary(t.TimeStarted)));

            // Each failed field is rebuilt by hand, with its id columns flattened into name/value
            // pairs. NextScheduledEvent stays null unless the Thrift isset flag is set, so an
            // unset default of 0 never becomes DateTime.MinValue.
            this.CreateMap<DMZKeyManagementService.KeyRotationResponseRotationDetails, KeyRotationDetailsDto>()
                .ForMember(f => f.TimeStarted, m => m.MapFrom(t => System.DateTime.FromBinary(t.TimeStarted)))
                .ForMember(f => f.FailedEncryptedFields, m => 
                    m.MapFrom(t => t.FailedEncryptedFields.Select(field => new FailedEncryptedField
                        {
                            TableName = field.TableName,
                            IdColumnValues = field.IdColumnValues.Select(idColVal => new KeyValuePair<string, object>(idColVal.Name, idColVal.Value))
                                .ToList(),
                            EncryptedColumn = field.EncryptedColumn,
                            ErrorMessage = field.ErrorMessage
                        }).ToList())
                )
                .ForMember(f => f.NextScheduledEvent, m => m.MapFrom(t => t.__isset.nextScheduledEvent ?
                   (System.DateTime?)System.DateTime.FromBinary(t.NextScheduledEvent) :
                   (System.DateTime?)null));

            // Mapped by member-name convention only.
            this.CreateMap<DMZKeyManagementService.KeyRotationSchedule, KeyRotationSchedule>();
            
            //--- From the app
            this.CreateMap<KeyRotationSchedule, DMZKeyManagementService.KeyRotationSchedule>()
                .ForMember(f => f.__isset, m => m.Ignore());

            // Mapped by member-name convention, with no member-level overrides.
            this.CreateMap<DMZKeyManagementService.KeyRotationResponse, KeyRotationStatusResult>();
        }

        #endregion
    }
}
