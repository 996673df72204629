' Stand-in for the LIMS business layer's DTOs: each with its key (Id), so that the OData model builds; further members only where a caller uses them.
Imports RnD.Common.Interfaces
Imports RnD.Common.Enums

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class AttributeDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class WorksheetTypeHeaderDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class WorksheetHeaderDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class RequestHeaderDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class RequestTemplateHeaderDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class SampleTypeHeaderDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class MethodCellHeaderDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class MethodFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class ParameterFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class ParameterDocumentDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class ProtocolFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class ProtocolConditionSetDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class ProtocolCellInfoProfileDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class ProtocolCellParameterProfileDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class ProtocolCellSampleTypeFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class ProtocolConditionSetConditionDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class ProtocolInfoProfileDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class ProtocolTimePointDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class SampleTypeParameterProfileFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class SampleTypeInfoProfileFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class RequestTemplateSampleTypeFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class ParameterProfileParameterDefinitionFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class ParameterPPSGSpecificationDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class BillOfMaterialFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class BillOfMaterialItemFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class BillOfMaterialItemFullSubstitutionDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class SampleHeaderDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class LicenseDTO : Inherits BaseDTO : Public Property Id As Decimal? : Public Property Description As String : End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces
    Public Class WorksheetTypeInfoProfileFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class RequestTemplateRequestTemplateFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class RequestTemplateInfoProfileFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Interspec.Model
    Public Class FrameInfoProfileFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class SpecificationKeysDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.FWB.Model
    Public Class FormulationMaterialHeaderDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class FormulationMaterialDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class FormulationParameterDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class FormulationCalculatedParameterDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class FormulationComponentDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class FormulationPriceDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class FormulaWorkbenchDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class FormulationLayoutHeaderDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class FormulationLayoutDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class FormulationLayoutDetailDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class FormulationBuilderDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class FormulationBuilderColumnDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class FormulationBuilderRowCellDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class FormulationBuilderRowDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.SCC.Model
    Public Class EnquiryFullDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
    Public Class CreateEnquiryDTO : Inherits BaseDTO : Public Property Id As Decimal? : End Class
End Namespace
