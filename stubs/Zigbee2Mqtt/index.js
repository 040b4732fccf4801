// Stand-in for Zigbee2MQTT, an outside program that needs a Zigbee adapter (a device). It reads
// data/configuration.yaml, connects to the configured MQTT broker, publishes the bridge state and
// the bridge info (with the configuration) as retained messages, and stops on SIGINT.
const fs = require('fs');
const mqtt = require('mqtt');
const YAML = require('yaml');

const config = YAML.parse(fs.readFileSync('data/configuration.yaml', 'utf8'));
const baseTopic = config.mqtt.base_topic || 'zigbee2mqtt';
const stateTopic = `${baseTopic}/bridge/state`;
const offline = JSON.stringify({ state: 'offline' });

const client = mqtt.connect(config.mqtt.server, {
    username: config.mqtt.user || undefined,
    password: config.mqtt.password || undefined,
    reconnectPeriod: 0,
    will: { topic: stateTopic, payload: offline, retain: true },
});

client.on('connect', () => {
    const { password, ...mqttConfig } = config.mqtt;
    const info = { version: require('./package.json').version, config: { ...config, mqtt: mqttConfig } };
    client.publish(`${baseTopic}/bridge/info`, JSON.stringify(info), { retain: true });
    client.publish(stateTopic, JSON.stringify({ state: 'online' }), { retain: true });
    console.log(`Zigbee2MQTT started on ${config.serial && config.serial.port}, MQTT ${config.mqtt.server}`);
});

client.on('error', (error) => {
    console.error(`MQTT error: ${error.message}`);
    process.exit(1);
});

process.on('SIGINT', () => {
    client.publish(stateTopic, offline, { retain: true }, () => client.end(false, () => process.exit(0)));
});
