// The functions a chat reply may call (ToolCall.NameEnum).
internal enum FunctionKind { unknownFunction, getSimilarFormulas, FunctionB }
