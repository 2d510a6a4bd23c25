namespace AltaVex.ServiceReference1 {
    using System.Runtime.Serialization;
    using System;
    
    
    public partial class CompositeType : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string FilePack_IDField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string FilterField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string PackageOffTableField;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string Param1Field;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string Param2Field;
        
        [System.Runtime.Serialization.OptionalFieldAttribute()]
        private string Param3Field;
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FilePack_ID {
            get {
                return this.FilePack_IDField;
            }
            set {
                if ((object.ReferenceEquals(this.FilePack_IDField, value) != true)) {
                    this.FilePack_IDField = value;
                    this.RaisePropertyChanged("FilePack_ID");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Filter {
            get {
                return this.FilterField;
            }
            set {
                if ((object.ReferenceEquals(this.FilterField, value) != true)) {
                    this.FilterField = value;
                    this.RaisePropertyChanged("Filter");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PackageOffTable {
            get {
                return this.PackageOffTableField;
            }
            set {
                if ((object.ReferenceEquals(this.PackageOffTableField, value) != true)) {
                    this.PackageOffTableField = value;
                    this.RaisePropertyChanged("PackageOffTable");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Param1 {
            get {
                return this.Param1Field;
            }
            set {
                if ((object.ReferenceEquals(this.Param1Field, value) != true)) {
                    this.Param1Field = value;
                    this.RaisePropertyChanged("Param1");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Param2 {
            get {
                return this.Param2Field;
            }
            set {
                if ((object.ReferenceEquals(this.Param2Field, value) != true)) {
                    this.Param2Field = value;
                    this.RaisePropertyChanged("Param2");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Param3 {
            get {
                return this.Param3Field;
            }
            set {
                if ((object.ReferenceEquals(this.Param3Field, value) != true)) {
                    this.Param3Field = value;
                    this.RaisePropertyChanged("Param3");
                }
            }
        }
    }
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://PeldavoTest", ConfigurationName="ServiceReference1.IService1")]
    public interface IService1 {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://PeldavoTest/IService1/GetData", ReplyAction="http://PeldavoTest/IService1/GetDataResponse")]
        string GetData(int value);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://PeldavoTest/IService1/RequestParameter2", ReplyAction="http://PeldavoTest/IService1/RequestParameter2Response")]
        string RequestParameter2(ref CompositeType param);
        
        [System.ServiceModel.OperationContractAttribute(IsOneWay=true, Action="http://PeldavoTest/IService1/RequestParameterEV")]
        void RequestParameterEV(CompositeType param);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://PeldavoTest/IService1/RequestParameterEV_ReqGet", ReplyAction="http://PeldavoTest/IService1/RequestParameterEV_ReqGetResponse")]
        string RequestParameterEV_ReqGet(ref CompositeType param);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://PeldavoTest/IService1/RequestParameterDB", ReplyAction="http://PeldavoTest/IService1/RequestParameterDBResponse")]
        string RequestParameterDB(ref CompositeType param);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://PeldavoTest/IService1/SessionUpkeep", ReplyAction="http://PeldavoTest/IService1/SessionUpkeepResponse")]
        string SessionUpkeep(ref CompositeType param);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://PeldavoTest/IService1/RequestReceiveFile", ReplyAction="http://PeldavoTest/IService1/RequestReceiveFileResponse")]
        string RequestReceiveFile(ref CompositeType param);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://PeldavoTest/IService1/SendFile", ReplyAction="http://PeldavoTest/IService1/SendFileResponse")]
        string SendFile(ref CompositeType param);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://PeldavoTest/IService1/BlastSessionClose", ReplyAction="http://PeldavoTest/IService1/BlastSessionCloseResponse")]
        void BlastSessionClose();
        
        [System.ServiceModel.OperationContractAttribute(IsOneWay=true, Action="http://PeldavoTest/IService1/TestParameterOneWayTrue")]
        void TestParameterOneWayTrue(int a);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://PeldavoTest/IService1/TestParameterOneWayFalse", ReplyAction="http://PeldavoTest/IService1/TestParameterOneWayFalseResponse")]
        int TestParameterOneWayFalse(int a);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://PeldavoTest/IService1/RequestParameterZero", ReplyAction="http://PeldavoTest/IService1/RequestParameterZeroResponse")]
        AltaVex.ServiceReference1.CompositeType RequestParameterZero();
    }
}
