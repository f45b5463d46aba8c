Option Strict Off
Option Explicit On

Namespace FinOn_Databox

    ''' <summary>
    ''' One entry of the databox list (getDataboxResponse.result). Element names are the field names,
    ''' in the databox namespace.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://finanzonline.bmf.gv.at/fon/ws/databox")>  _
    Partial Public Class databoxListEntry
        ''' <summary>
        ''' XmlSerializer writes these public fields as child elements in declaration order, each
        ''' named after its field and placed in the databox namespace given by the XmlType
        ''' attribute.
        ''' </summary>
        Public stnr As String
        Public name As String
        Public anbringen As String
        Public zrvon As String
        Public zrbis As String
        ''' <summary>
        ''' DataType date makes XmlSerializer read and write only the calendar part of datbesch, so
        ''' a time of day is dropped on output and comes back as midnight.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
        Public datbesch As Date
        Public erltyp As String
        Public fileart As String
        ''' <summary>
        ''' ts_zust has no DataType override, so unlike datbesch it is handled as a full date and
        ''' time value.
        ''' </summary>
        Public ts_zust As Date
        Public applkey As String
        Public filebez As String
        Public status As String
    End Class

    ''' <summary>
    ''' Request body for the databox list call; with IsWrapped the six members sit inside one
    ''' getDataboxRequest element, in the order given by their Order values rather than by field
    ''' position.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="getDataboxRequest", WrapperNamespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", IsWrapped:=true)>  _
    Public Class getDataboxRequest
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=0)>  _
        Public tid As String
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=1)>  _
        Public benid As String
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=2)>  _
        Public id As String
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=3)>  _
        Public erltyp As String
        ''' <summary>
        ''' ts_zust_von and ts_zust_bis are Date structures and cannot be Nothing, so a caller that
        ''' leaves them unset sends Date.MinValue.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=4)>  _
        Public ts_zust_von As Date
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=5)>  _
        Public ts_zust_bis As Date
    End Class

    ''' <summary>
    ''' Request body for fetching a single databox entry; it shares tid, benid and id with
    ''' getDataboxRequest and adds applkey, a name also carried by databoxListEntry.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="getDataboxEntryRequest", WrapperNamespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", IsWrapped:=true)>  _
    Public Class getDataboxEntryRequest
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=0)>  _
        Public tid As String
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=1)>  _
        Public benid As String
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=2)>  _
        Public id As String
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=3)>  _
        Public applkey As String
    End Class

    ''' <summary>
    ''' result is the entry's file, Base64-encoded.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="getDataboxEntryResponse", WrapperNamespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", IsWrapped:=true)>  _
    Public Class getDataboxEntryResponse
        ''' <summary>
        ''' rc and msg come back beside result in the same wrapper element; result holds Base64
        ''' text, so it has to be decoded before it can be written out as bytes.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=0)>  _
        Public rc As Integer
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=1)>  _
        Public msg As String
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=2)>  _
        Public result As String
    End Class

End Namespace
