// PayLComm's terminal settings (MiscCommProp.PinPadCommType) under the name the service's files use.
global using MiscCommProp = PayLComm.MiscCommProp;
