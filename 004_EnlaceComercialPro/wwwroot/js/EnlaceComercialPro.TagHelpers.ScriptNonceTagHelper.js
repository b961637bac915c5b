// Named by the client dashboard view as its first script; it carries no behaviour of its own (the nonce comes from the ScriptNonceTagHelper class on the server).
