/*
 * Client of the Qt WebChannel protocol for the licence screen: the softphone that shows the page
 * (Qt WebEngine) gives qt.webChannelTransport, and new QWebChannel(transport, callback) hands the
 * callback channel.objects, whose methods post an invokeMethod message to the softphone. Only
 * method calls are supported (the page calls no properties or signals). In a plain browser there
 * is no qt object and the page never creates a channel.
 */
function QWebChannel(transport, initCallback) {
    var channel = this, nextId = 0, callbacks = {};
    var TYPE_INIT = 3, TYPE_IDLE = 4, TYPE_INVOKE_METHOD = 6, TYPE_RESPONSE = 10;
    this.objects = {};

    function send(message, callback) {
        if (callback) {
            message.id = nextId++;
            callbacks[message.id] = callback;
        }
        transport.send(JSON.stringify(message));
    }

    transport.onmessage = function (event) {
        var data = typeof event.data === 'string' ? JSON.parse(event.data) : event.data;
        if (data.type === TYPE_RESPONSE && callbacks[data.id]) {
            callbacks[data.id](data.data);
            delete callbacks[data.id];
        }
    };

    send({ type: TYPE_INIT }, function (objects) {
        Object.keys(objects).forEach(function (name) {
            var proxy = {};
            (objects[name].methods || []).forEach(function (method) {
                proxy[method[0]] = function () {
                    send({ type: TYPE_INVOKE_METHOD, object: name, method: method[1], args: Array.prototype.slice.call(arguments) });
                };
            });
            channel.objects[name] = proxy;
        });
        send({ type: TYPE_IDLE });
        if (initCallback) initCallback(channel);
    });
}
