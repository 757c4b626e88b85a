Module usbcomms
End Module
