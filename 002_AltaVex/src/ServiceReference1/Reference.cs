namespace AltaVex.ServiceReference1
{
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="CompositeType", Namespace="http://schemas.datacontract.org/2004/07/BlastWcfServer")]
    public partial class CompositeType : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    {
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool BoolValueField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool ByteDataCompressorModeField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private bool RequesttByteDataCompressField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string StringValueField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private byte[] m_ByteDataField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string[] m_OperationRequestField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string[] m_ResponseAnswersField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private ulong m_SequentialIDField;

        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private System.Data.DataSet m_datasetField;

        [global::System.ComponentModel.BrowsableAttribute(false)]
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData
        {
            get
            {
                return this.extensionDataField;
            }
            set
            {
                this.extensionDataField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool BoolValue
        {
            get
            {
                return this.BoolValueField;
            }
            set
            {
                if ((this.BoolValueField.Equals(value) != true))
                {
                    this.BoolValueField = value;
                    this.RaisePropertyChanged("BoolValue");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool ByteDataCompressorMode
        {
            get
            {
                return this.ByteDataCompressorModeField;
            }
            set
            {
                if ((this.ByteDataCompressorModeField.Equals(value) != true))
                {
                    this.ByteDataCompressorModeField = value;
                    this.RaisePropertyChanged("ByteDataCompressorMode");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool RequesttByteDataCompress
        {
            get
            {
                return this.RequesttByteDataCompressField;
            }
            set
            {
                if ((this.RequesttByteDataCompressField.Equals(value) != true))
                {
                    this.RequesttByteDataCompressField = value;
                    this.RaisePropertyChanged("RequesttByteDataCompress");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string StringValue
        {
            get
            {
                return this.StringValueField;
            }
            set
            {
                if ((object.ReferenceEquals(this.StringValueField, value) != true))
                {
                    this.StringValueField = value;
                    this.RaisePropertyChanged("StringValue");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public byte[] m_ByteData
        {
            get
            {
                return this.m_ByteDataField;
            }
            set
            {
                if ((object.ReferenceEquals(this.m_ByteDataField, value) != true))
                {
                    this.m_ByteDataField = value;
                    this.RaisePropertyChanged("m_ByteData");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string[] m_OperationRequest
        {
            get
            {
                return this.m_OperationRequestField;
            }
            set
            {
                if ((object.ReferenceEquals(this.m_OperationRequestField, value) != true))
                {
                    this.m_OperationRequestField = value;
                    this.RaisePropertyChanged("m_OperationRequest");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string[] m_ResponseAnswers
        {
            get
            {
                return this.m_ResponseAnswersField;
            }
            set
            {
                if ((object.ReferenceEquals(this.m_ResponseAnswersField, value) != true))
                {
                    this.m_ResponseAnswersField = value;
                    this.RaisePropertyChanged("m_ResponseAnswers");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public ulong m_SequentialID
        {
            get
            {
                return this.m_SequentialIDField;
            }
            set
            {
                if ((this.m_SequentialIDField.Equals(value) != true))
                {
                    this.m_SequentialIDField = value;
                    this.RaisePropertyChanged("m_SequentialID");
                }
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Data.DataSet m_dataset
        {
            get
            {
                return this.m_datasetField;
            }
            set
            {
                if ((object.ReferenceEquals(this.m_datasetField, value) != true))
                {
                    this.m_datasetField = value;
                    this.RaisePropertyChanged("m_dataset");
                }
            }
        }

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        protected void RaisePropertyChanged(string propertyName)
        {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null))
            {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
}

namespace AltaVex.ServiceReference1
{
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class Service1Client : System.ServiceModel.ClientBase<AltaVex.ServiceReference1.IService1>, AltaVex.ServiceReference1.IService1
    {
        public Service1Client()
        {
        }

        public Service1Client(string endpointConfigurationName) : base(endpointConfigurationName)
        {
        }

        public Service1Client(string endpointConfigurationName, string remoteAddress) : base(endpointConfigurationName, remoteAddress)
        {
        }

        public Service1Client(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : base(endpointConfigurationName, remoteAddress)
        {
        }

        public Service1Client(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress)
        {
        }

        public string GetData(int value)
        {
            return base.Channel.GetData(value);
        }

        public string RequestParameter2(ref AltaVex.ServiceReference1.CompositeType param)
        {
            return base.Channel.RequestParameter2(ref param);
        }

        public void RequestParameterEV(AltaVex.ServiceReference1.CompositeType param)
        {
            base.Channel.RequestParameterEV(param);
        }

        public string RequestParameterEV_ReqGet(ref AltaVex.ServiceReference1.CompositeType param)
        {
            return base.Channel.RequestParameterEV_ReqGet(ref param);
        }

        public string RequestParameterDB(ref AltaVex.ServiceReference1.CompositeType param)
        {
            return base.Channel.RequestParameterDB(ref param);
        }

        public string SessionUpkeep(ref AltaVex.ServiceReference1.CompositeType param)
        {
            return base.Channel.SessionUpkeep(ref param);
        }

        public string RequestReceiveFile(ref AltaVex.ServiceReference1.CompositeType param)
        {
            return base.Channel.RequestReceiveFile(ref param);
        }

        public string SendFile(ref AltaVex.ServiceReference1.CompositeType param)
        {
            return base.Channel.SendFile(ref param);
        }

        public void BlastSessionClose()
        {
            base.Channel.BlastSessionClose();
        }

        public void TestParameterOneWayTrue(int a)
        {
            base.Channel.TestParameterOneWayTrue(a);
        }

        public int TestParameterOneWayFalse(int a)
        {
            return base.Channel.TestParameterOneWayFalse(a);
        }

        public AltaVex.ServiceReference1.CompositeType RequestParameterZero()
        {
            return base.Channel.RequestParameterZero();
        }
    }
}
